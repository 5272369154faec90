' Stand-in for the AppServer client library (Progress.Open4GL): the connect string names a local
' folder (a path or a file: URL); running a routine reads <folder>/<routine>.xml, a "Cmds" DataSet
' of vicCmd/Params/vicCmdJump rows, and hands it back in the dataset it was sent (an INPUT-OUTPUT
' dataset's data is replaced on return); what it was sent, blobs too, is kept in
' <folder>/<routine>.received.xml. No folder: the errors of a server that cannot be reached.
Imports System.IO

Namespace Global.Progress.Open4GL
    Public Class RunTimeProperties
        ''' <summary>
        ''' The name and value are dropped in this stub, while the library's RunTimeProperties keeps
        ''' the setting for the client's run time.
        ''' </summary>
        Public Shared Sub SetIntProperty(Name As String, Value As Integer)
        End Sub
    End Class

    Public Class Open4GLException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

Namespace Global.Progress.Open4GL.Proxy
    Public Enum ParamArrayMode
        INPUT = 1
        OUTPUT = 2
        INPUT_OUTPUT = 3
    End Enum

    Public Class TempTableMetaData
        Public Sub New(Name As String, Unused As Object, Fields As Integer, Flag As Boolean)
        End Sub
        Public Sub SetFieldMetaData(Position As Integer, Name As String, Extent As Integer, Type As Integer, Index As Integer, Flag As Integer)
        End Sub
    End Class

    Public Class ProDataSetMetaData
        Public Sub New(Name As String, Unused As Object)
        End Sub
        Public Sub AddDataTable(Table As TempTableMetaData)
        End Sub
    End Class

    Public Class [ParamArray]
        Friend Values() As Object
        Friend Outputs() As Object

        Public Sub New(Count As Integer)
            ReDim Values(Count - 1)
            ReDim Outputs(Count - 1)
        End Sub
        ''' <summary>
        ''' Mode is ignored in this stub, so every value is kept as input and outputs come only from
        ''' what RunProc sets.
        ''' </summary>
        Public Sub AddCharacter(Index As Integer, Value As String, Mode As ParamArrayMode)
            Values(Index) = Value
        End Sub
        Public Sub AddDataset(Index As Integer, Value As DataSet, Mode As ParamArrayMode, MetaData As ProDataSetMetaData)
            Values(Index) = Value
        End Sub
        Public Function GetOutputParameter(Index As Integer) As Object
            If IsNothing(Outputs(Index)) Then Throw New Open4GLException("Output parameter " & Index & " is not available: the procedure did not run.")
            Return Outputs(Index)
        End Function
    End Class

    Public Class Connection
        Implements IDisposable
        Friend Folder As String
        Public WaitIfBusy As Boolean
        Public SessionModel, InitialConnections, MinConnections, MaxConnections, SocketTimeout, IdleConnectionTimeout, ConnectionLifetime As Integer

        ''' <summary>
        ''' UserId, Password and Info are unused in this stub, while the library passes them to the
        ''' AppServer when it connects.
        ''' </summary>
        Public Sub New(Url As String, UserId As String, Password As String, Info As String)
            Folder = If(Url.StartsWith("file:", StringComparison.OrdinalIgnoreCase), New Uri(Url).LocalPath, Url)
        End Sub
        Public Sub ReleaseConnection()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ProObject
        Implements IDisposable
        Protected Conn As Connection
        Public ReadOnly Property isSessionAvailable As Boolean
            Get
                Return Not IsNothing(Conn) AndAlso Directory.Exists(Conn.Folder)
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
            Conn = Nothing
        End Sub
    End Class

    Public Class OpenAppObject
        Inherits ProObject
        Public ReadOnly Property ConnectionId As String = Guid.NewGuid.ToString
        Public Property RequestId As String = ""

        Public Sub New(Connection As Connection, AppServiceName As String)
            Conn = Connection
            If Not isSessionAvailable Then Throw New Open4GLException("Communications failure: the AppServer at " & Conn.Folder & " cannot be reached. (7175)")
        End Sub

        ' Parameters 0 and 1 (session, sub-session) come back kept, or new when empty; the session
        ' carries one tab. The routine is parameter 3, its commands the dataset of parameter 4.
        Public Sub RunProc(ProcName As String, Params As [ParamArray])
            If Not isSessionAvailable Then Throw New Open4GLException("Communications failure: the AppServer at " & If(Conn Is Nothing, "", Conn.Folder) & " cannot be reached. (7175)")
            RequestId = Guid.NewGuid.ToString
            Dim RoutineFile As String = Path.Combine(Conn.Folder, CStr(Params.Values(3)).Split(ChrW(8))(0) & ".xml")
            Dim Cmds As DataSet = CType(Params.Values(4), DataSet)
            Cmds.WriteXml(Path.ChangeExtension(RoutineFile, ".received.xml"), XmlWriteMode.WriteSchema)
            If Not File.Exists(RoutineFile) Then Throw New Open4GLException("** """ & Params.Values(3) & """ was not found. (293)")
            Cmds.Clear()
            Cmds.ReadXml(RoutineFile)
            Cmds.AcceptChanges()
            Dim Session As String = CStr(Params.Values(0))
            If Session = "" Then Session = Guid.NewGuid.ToString("N")
            Dim SubSession As String = CStr(Params.Values(1))
            If SubSession = "" Then SubSession = Guid.NewGuid.ToString("N")
            Params.Outputs(0) = Session & vbTab & Params.Values(2)
            Params.Outputs(1) = SubSession
            Params.Outputs(4) = Cmds
        End Sub
    End Class
End Namespace
