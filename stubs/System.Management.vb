' Stands in for System.Management (WMI), which throws under Mono: answers the Win32_Process query from this machine's /proc.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Management

    ''' <summary>
    ''' Runs "Select * from Win32_Process [where Name = 'name']" over the processes of this machine.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Private ReadOnly Query As String

        Public Sub New(ByVal queryString As String)
            Query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim Found As Match = Regex.Match(Query, "^\s*select\s+\*\s+from\s+Win32_Process\s*(where\s+Name\s*=\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase)
            If Not Found.Success Then
                Throw New ArgumentException("Query not supported: " & Query)
            End If
            Dim Result As New ManagementObjectCollection
            For Each ProcDir As String In Directory.GetDirectories("/proc")
                Dim Pid As Integer
                If Integer.TryParse(Path.GetFileName(ProcDir), Pid) Then
                    Try
                        Dim Name As String = File.ReadAllText(Path.Combine(ProcDir, "comm")).TrimEnd(ControlChars.Lf)
                        If Not Found.Groups(1).Success OrElse String.Equals(Name, Found.Groups(2).Value, StringComparison.OrdinalIgnoreCase) Then
                            Result.Add(New ManagementObject(ProcDir, Name))
                        End If
                    Catch ex As IOException
                        ' the process ended while it was read
                    End Try
                End If
            Next
            Return Result
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    ''' <summary>
    ''' One Win32_Process: its Name and GetOwner (the user and domain that run it).
    ''' </summary>
    Public Class ManagementObject
        Private ReadOnly ProcDir As String
        Private ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal iProcDir As String, ByVal Name As String)
            ProcDir = iProcDir
            Properties("Name") = Name
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property

        ''' <summary>
        ''' GetOwner fills args(0) with the user name and args(1) with the domain (this machine)
        ''' and returns 0; it returns 2 when the owner cannot be read.
        ''' </summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal args As Object()) As Object
            If Not String.Equals(methodName, "GetOwner", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Method not supported: " & methodName)
            End If
            Try
                Dim Uid As String = Nothing
                For Each Line As String In File.ReadAllLines(Path.Combine(ProcDir, "status"))
                    If Line.StartsWith("Uid:") Then Uid = Line.Substring(4).Trim.Split(ControlChars.Tab)(0)
                Next
                For Each Line As String In File.ReadAllLines("/etc/passwd")
                    Dim Fields As String() = Line.Split(":"c)
                    If Fields.Length > 2 AndAlso Fields(2) = Uid Then
                        args(0) = Fields(0)
                        args(1) = Environment.MachineName
                        Return 0UI
                    End If
                Next
            Catch ex As IOException
                ' the process ended while it was read
            End Try
            Return 2UI
        End Function
    End Class

End Namespace
