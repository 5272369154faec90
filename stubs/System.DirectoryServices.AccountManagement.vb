' Stands in for System.DirectoryServices.AccountManagement, which Mono lacks: a sign-in service over the local list named by VIC_SIGNIN_LIST.
Imports System.IO

Namespace Global.System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine
    End Enum

    ''' <summary>
    ''' Checks a user and password against the file named by the environment variable
    ''' VIC_SIGNIN_LIST: one "user:password" a line (the user without case, the password exactly).
    ''' Everything else is refused.
    ''' </summary>
    Public Class PrincipalContext
        Implements IDisposable

        Public Sub New(ByVal contextType As ContextType)
        End Sub

        Public Function ValidateCredentials(ByVal userName As String, ByVal password As String) As Boolean
            Dim ListFile As String = Environment.GetEnvironmentVariable("VIC_SIGNIN_LIST")
            If String.IsNullOrEmpty(ListFile) OrElse Not File.Exists(ListFile) OrElse userName Is Nothing Then
                Return False
            End If
            For Each Line As String In File.ReadAllLines(ListFile)
                Dim At As Integer = Line.IndexOf(":"c)
                If At > 0 AndAlso String.Equals(Line.Substring(0, At), userName, StringComparison.OrdinalIgnoreCase) AndAlso Line.Substring(At + 1) = password Then
                    Return True
                End If
            Next
            Return False
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
