' Stands in for System.DirectoryServices, whose Mono build hands every value over as text and lacks NativeObject, Invoke and serverless paths: the same calls over Mono's LDAP client (Novell.Directory.Ldap).
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

Namespace Global.System.DirectoryServices

    ''' <summary>
    ''' An entry at LDAP://host[:port]/dn. A path without a server (LDAP://dn, LDAP://rootDSE) goes
    ''' to the server named by the environment variable VIC_LDAP_SERVER (host[:port]; localhost
    ''' when unset). Reads anonymously, without a bind: Mono's LDAP client can lose a bind's answer
    ''' (its reader thread dies in Message.putReply), and the next search then waits for ever.
    ''' </summary>
    Public Class DirectoryEntry
        Implements IDisposable

        Friend ReadOnly Host As String
        Friend ReadOnly Port As Integer = 389
        Friend ReadOnly DN As String
        Private Conn As LdapConnection
        Private Schema As LdapSchema
        Private Loaded As PropertyCollection

        Public Sub New(ByVal path As String)
            Dim Server As String = ""
            DN = path.Substring(path.IndexOf("://") + 3)
            If DN.Contains("/") Then
                Server = DN.Substring(0, DN.IndexOf("/"))
                DN = DN.Substring(DN.IndexOf("/") + 1)
            ElseIf Not DN.Contains("=") And Not DN.Equals("rootDSE", StringComparison.OrdinalIgnoreCase) Then
                Server = DN
                DN = ""
            End If
            If Server = "" Then Server = If(Environment.GetEnvironmentVariable("VIC_LDAP_SERVER"), "localhost")
            If DN.Equals("rootDSE", StringComparison.OrdinalIgnoreCase) Then DN = ""
            Host = Server
            If Server.Contains(":") Then
                Host = Server.Substring(0, Server.LastIndexOf(":"))
                Port = CInt(Server.Substring(Server.LastIndexOf(":") + 1))
            End If
        End Sub

        ''' <summary>
        ''' An entry that Invoke("Members") handed out.
        ''' </summary>
        Public Sub New(ByVal adsObject As Object)
            Me.New(CType(adsObject, DirectoryEntry).Path)
        End Sub

        Friend ReadOnly Property Path As String
            Get
                Return "LDAP://" & Host & ":" & Port & "/" & DN
            End Get
        End Property

        ''' <summary>
        ''' Binds and reads the entry; throws when it is not on the server.
        ''' </summary>
        Public ReadOnly Property NativeObject As Object
            Get
                Search(DN, LdapConnection.SCOPE_BASE, "(objectClass=*)", New String() {"1.1"})
                Return Me
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                If Loaded Is Nothing Then
                    Loaded = New PropertyCollection
                    For Each Entry As LdapEntry In Search(DN, LdapConnection.SCOPE_BASE, "(objectClass=*)", Nothing)
                        Loaded.Fill(Entry, Me)
                    Next
                End If
                Return Loaded
            End Get
        End Property

        Public ReadOnly Property SchemaClassName As String
            Get
                Return Search(DN, LdapConnection.SCOPE_BASE, "(objectClass=*)", New String() {"structuralObjectClass"})(0).getAttribute("structuralObjectClass").StringValue
            End Get
        End Property

        ''' <summary>
        ''' Invoke("Members"): the entries that the group's member values name.
        ''' </summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            If Not methodName.Equals("Members", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Method not supported: " & methodName)
            End If
            Dim Members As New List(Of DirectoryEntry)
            For Each Member As String In Properties("member")
                Members.Add(New DirectoryEntry("LDAP://" & Host & ":" & Port & "/" & Member))
            Next
            Return Members
        End Function

        Friend Function Search(ByVal Base As String, ByVal Scope As Integer, ByVal Filter As String, ByVal Attrs As String()) As List(Of LdapEntry)
            If Conn Is Nothing Then
                Conn = New LdapConnection
                Conn.Connect(Host, Port)
            End If
            Dim Found As New List(Of LdapEntry)
            Dim Results As LdapSearchResults = Conn.Search(Base, Scope, Filter, Attrs, False)
            While Results.hasMore
                Found.Add(Results.next)
            End While
            Return Found
        End Function

        ''' <summary>
        ''' True for an attribute of octet string syntax on the server, which comes as bytes.
        ''' </summary>
        Friend Function IsBinary(ByVal AttrName As String) As Boolean
            If Schema Is Nothing Then Schema = Conn.FetchSchema(Conn.GetSchemaDN)
            Dim Attr As LdapAttributeSchema = Schema.getAttributeSchema(AttrName)
            Return Attr IsNot Nothing AndAlso Attr.SyntaxString = "1.3.6.1.4.1.1466.115.121.1.40"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Conn IsNot Nothing AndAlso Conn.Connected Then Conn.Disconnect()
        End Sub
    End Class

    ''' <summary>
    ''' Searches the subtree under SearchRoot with Filter, loading PropertiesToLoad (all when empty).
    ''' </summary>
    Public Class DirectorySearcher
        Implements IDisposable

        Private ReadOnly Root As DirectoryEntry
        Public Property Filter As String = "(objectClass=*)"
        Public ReadOnly Property PropertiesToLoad As New StringCollection
        Public Property PageSize As Integer

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Root = searchRoot
        End Sub

        Public Function FindOne() As SearchResult
            Dim Results As SearchResultCollection = FindAll()
            If Results.Count = 0 Then Return Nothing
            Return Results(0)
        End Function

        Public Function FindAll() As SearchResultCollection
            Dim Attrs As String() = Nothing
            If PropertiesToLoad.Count > 0 Then
                ReDim Attrs(PropertiesToLoad.Count - 1)
                PropertiesToLoad.CopyTo(Attrs, 0)
            End If
            Dim Results As New SearchResultCollection
            For Each Entry As LdapEntry In Root.Search(Root.DN, LdapConnection.SCOPE_SUB, Filter, Attrs)
                Results.Add(New SearchResult(Root, Entry))
            Next
            Return Results
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Public ReadOnly Property Path As String
        Public ReadOnly Property Properties As New PropertyCollection

        Friend Sub New(ByVal Root As DirectoryEntry, ByVal Entry As LdapEntry)
            Path = "LDAP://" & Root.Host & ":" & Root.Port & "/" & Entry.DN
            Properties.Fill(Entry, Root)
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(Path)
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits List(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The values of an entry by attribute name (without case); a name not there has no values.
    ''' </summary>
    Public Class PropertyCollection
        Private ReadOnly Values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If Not Values.ContainsKey(propertyName) Then Values(propertyName) = New PropertyValueCollection
                Return Values(propertyName)
            End Get
        End Property

        Friend Sub Fill(ByVal Entry As LdapEntry, ByVal Root As DirectoryEntry)
            For Each Attr As LdapAttribute In Entry.getAttributeSet
                If Root.IsBinary(Attr.Name) Then
                    For Each Value As SByte() In Attr.ByteValueArray
                        Dim Bytes(Value.Length - 1) As Byte
                        Buffer.BlockCopy(Value, 0, Bytes, 0, Value.Length)
                        Item(Attr.Name).Add(Bytes)
                    Next
                Else
                    Item(Attr.Name).AddRange(Attr.StringValueArray)
                End If
            Next
        End Sub
    End Class

    Public Class PropertyValueCollection
        Inherits List(Of Object)

        ''' <summary>
        ''' Nothing, the one value, or an array of the values.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                If Count = 0 Then Return Nothing
                If Count = 1 Then Return Me(0)
                Return ToArray()
            End Get
        End Property
    End Class

End Namespace
