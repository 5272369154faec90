Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Starts slapd on a free loopback port with the directory of stubs/ldap (from a copy in a temp folder),
''' names the sign-in list and the server for paths without one, and stops slapd at the end.
''' </summary>
Public Class LdapServer
    Implements IDisposable

    Public ReadOnly Server As String
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath, "vic-ldap-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Slapd As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "db"))
        For Each Source As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ldap"))
            File.WriteAllText(Path.Combine(Dir, Path.GetFileName(Source)), File.ReadAllText(Source).Replace("CONSOLEUSER", Environment.UserName))
        Next
        Run("/usr/sbin/slapadd", "-f slapd.conf -l directory.ldif").WaitForExit()
        Dim Free As New TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Server = "127.0.0.1:" & CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Slapd = Run("/usr/sbin/slapd", "-f slapd.conf -h ldap://" & Server & "/ -d 0")
        For Tries As Integer = 1 To 100
            Try
                Using Client As New TcpClient("127.0.0.1", CInt(Server.Split(":"c)(1)))
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Environment.SetEnvironmentVariable("VIC_SIGNIN_LIST", Path.Combine(Dir, "signin.txt"))
        Environment.SetEnvironmentVariable("VIC_LDAP_SERVER", Server)
    End Sub

    Private Function Run(Program As String, Arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(Program, Arguments) With {.WorkingDirectory = Dir, .UseShellExecute = False})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Slapd.Kill()
        Slapd.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub
End Class
