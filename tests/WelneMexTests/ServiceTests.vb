Imports System.Net
Imports System.Net.Sockets

' The service under Debian's mono-service, from this folder, on free loopback ports written into
' its config, with its own event log folder.
Public Class ServiceTests
    ''' <summary>
    ''' Here is the test assembly's folder, which also holds WelneMex.exe and its config; Run is a
    ''' scratch folder under the temp path that is rebuilt for each service start.
    ''' </summary>
    Private Shared ReadOnly Here As String = IO.Path.GetDirectoryName(GetType(ServiceTests).Assembly.Location)
    Private Shared ReadOnly Run As String = IO.Path.Combine(IO.Path.GetTempPath, "WelneMexTests")

    ''' <summary>
    ''' Binding to port 0 lets the system choose a free port; the probe stops straight away so the
    ''' service can bind that port itself.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ' All event log entries as text.
    Private Shared Function EventText() As String
        ' Every .log file anywhere under the events folder, the folder given to the service
        ' through MONO_EVENTLOG_TYPE, is read and joined with line feeds.
        Return String.Join(vbLf, IO.Directory.GetFiles(IO.Path.Combine(Run, "events"), "*.log", IO.SearchOption.AllDirectories).Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    Private Shared Function WaitFor(Check As Func(Of Boolean)) As Boolean
        ' Up to 300 checks, 100 ms apart, which is about 30 seconds; on timeout it returns False
        ' instead of throwing, so each caller's assertion supplies the message.
        For i As Integer = 1 To 300
            If Check() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ' Starts the service from this folder on a free port, hands the port to Use, then stops it.
    Private Shared Sub WithService(Use As Action(Of Integer))
        ' Wiping Run first keeps event text and a lock file from an earlier test from satisfying
        ' the waits below.
        If IO.Directory.Exists(Run) Then IO.Directory.Delete(Run, True)
        IO.Directory.CreateDirectory(IO.Path.Combine(Run, "events"))
        Dim Port As Integer = FreePort()
        ' The config beside the exe is overwritten, with the chosen port and a second free port
        ' for the SSL setting.
        IO.File.WriteAllText(IO.Path.Combine(Here, "WelneMex.exe.config"), "<configuration><appSettings>" &
            "<add key=""jaldanix.vic.svc.port"" value=""" & Port & """ /><add key=""jaldanix.vic.svc.sslport"" value=""" & FreePort() & """ />" &
            "</appSettings></configuration>")
        Dim Lock As String = IO.Path.Combine(Run, "svc.lock")
        ' --no-daemon keeps mono-service in the foreground so this Process stays attached to it,
        ' -l names the lock file and -d sets the working directory.
        Dim Info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Lock & " -d:" & Here & " " & IO.Path.Combine(Here, "WelneMex.exe")) With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & IO.Path.Combine(Run, "events")
        Info.EnvironmentVariables("temp") = Run ' where the sessions are saved on stop
        Using Service As Process = Process.Start(Info)
            Try
                ' The "Listening on" log entry is the only readiness signal, so commands are sent
                ' only after it appears.
                Assert.True(WaitFor(Function() EventText().Contains("Listening on http://*:" & Port & "/")), "the service did not listen")
                Use(Port)
                Assert.True(WaitFor(Function() IO.File.Exists(Lock)))
                ' The lock file's text is taken as the process id to signal; the stop is then
                ' confirmed by the exit, the "Stopped" event and the lock file being gone.
                Process.Start("kill", IO.File.ReadAllText(Lock).Trim).WaitForExit()
                Assert.True(Service.WaitForExit(30000), "the service did not stop")
                Assert.Contains("VIC Service Stopped", EventText())
                Assert.False(IO.File.Exists(Lock))
            Finally
                ' Runs even when an assertion fails, so a hung service does not stay alive holding
                ' its ports.
                If Not Service.HasExited Then Service.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MonoServiceStartsAnswersRunsAPluginCommandAndStops()
        WithService(Sub(Port)
                        Assert.Contains("Startup Parameter:update = ", EventText())
                        Using Client As New WebClient
                            Assert.Equal("cb({""success"":true});", Client.DownloadString("http://localhost:" & Port & "/app/?callback=cb&cmd1=" & WebUtility.UrlEncode("TCPUDP|PAUSE|10")))
                        End Using
                        ' Log entries can land after the HTTP answer, so the PAUSE entry is waited
                        ' for rather than read once.
                        Assert.True(WaitFor(Function() EventText().Contains("Command:PAUSE;")))
                        Assert.Contains("Result:OK", EventText())
                    End Sub)
    End Sub

    ' A port setting that is not a number: the service logs why and does not start.
    <Fact>
    Public Sub PortThatIsNoNumberStopsTheStart()
        ' WithService is not used here because the service is expected never to listen; the port
        ' setting is "notaport".
        If IO.Directory.Exists(Run) Then IO.Directory.Delete(Run, True)
        IO.Directory.CreateDirectory(IO.Path.Combine(Run, "events"))
        IO.File.WriteAllText(IO.Path.Combine(Here, "WelneMex.exe.config"), "<configuration><appSettings>" &
            "<add key=""jaldanix.vic.svc.port"" value=""notaport"" /><add key=""jaldanix.vic.svc.sslport"" value=""" & FreePort() & """ />" &
            "</appSettings></configuration>")
        Dim Info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & IO.Path.Combine(Run, "svc.lock") & " -d:" & Here & " " & IO.Path.Combine(Here, "WelneMex.exe")) With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & IO.Path.Combine(Run, "events")
        Using Service As Process = Process.Start(Info)
            Try
                ' Exiting within 30 seconds is the expected outcome; the message only describes
                ' the failure case.
                Assert.True(Service.WaitForExit(30000), "the service runs with no listener")
                ' The text is the standard FormatException message, raised when the port setting
                ' is parsed as a number.
                Assert.Contains("VIC Service Startup Error:Input string was not in a correct format.", EventText())
            Finally
                If Not Service.HasExited Then Service.Kill()
            End Try
        End Using
    End Sub

    ' The service has no window: a routine logs no error from the window's connection image.
    <Fact>
    Public Sub RoutineRunsWithoutAWindowError()
        Dim Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "WelneMexRoutines")).FullName
        ' Greet.xml holds one already-processed command whose result is the JSON with an
        ' ajaxcallback placeholder, and the expected answer shows cb in that place.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Greet.xml"), "<Cmds><vicCmd><Identifier>1</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>1</cOrder><CmdGroup>Main</CmdGroup>" &
            "<CmdProcessed>true</CmdProcessed><Target>FinalResponse</Target><Cmd>JSON</Cmd><CmdResultMsg>&lt;ajaxcallback&gt;({""greeted"":true});</CmdResultMsg></vicCmd></Cmds>")
        WithService(Sub(Port)
                        Using Client As New WebClient
                            Assert.Equal("cb({""greeted"":true});", Client.DownloadString("http://localhost:" & Port & "/app/?callback=cb&session=&appserver=" & WebUtility.UrlEncode(Folder) & "&cmd1=" & WebUtility.UrlEncode("|Greet")))
                        End Using
                    End Sub)
        ' The check comes after WithService has stopped the service, so all of its log entries are
        ' already written.
        Assert.DoesNotContain("ConnectionImage", EventText())
    End Sub
End Class
