Imports System.Net
Imports CalneFen

''' <summary>
''' Starts the program's listener the way the window does, once per test process, and sends it
''' requests.
''' </summary>
Public Module TestHost
    Public Frm As _VicMainFrm

    Public Function Port() As Integer
        SyncLock GetType(TestHost)
            If IsNothing(Frm) Then
                ' Each test process is one program with a %temp% of its own: the program deletes the
                ' sessions file there (calnefen.xml) whenever it starts a request.
                Dim Temp As String = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetEnvironmentVariable("temp"), Reflection.Assembly.GetExecutingAssembly.GetName.Name)).FullName
                Environment.SetEnvironmentVariable("temp", Temp)
                Environment.SetEnvironmentVariable("TEMP", Temp)
                ' The window lives on its own thread with its message loop, as in the program.
                Dim Ready As New Threading.ManualResetEvent(False)
                Dim UI As New Threading.Thread(Sub()
                                                   StartProgram()
                                                   Frm.Show()
                                                   Ready.Set()
                                                   Windows.Forms.Application.Run()
                                               End Sub)
                UI.IsBackground = True
                UI.SetApartmentState(Threading.ApartmentState.STA)
                UI.Start()
                Ready.WaitOne(20000)
                ' When the tests' domain is unloaded, the window is disposed and its loop ended on its
                ' own thread first: the finalizer disposed it while that thread still used X.
                AddHandler AppDomain.CurrentDomain.DomainUnload, Sub()
                                                                     Frm.Invoke(Sub()
                                                                                    Frm.Dispose()
                                                                                    Windows.Forms.Application.ExitThread()
                                                                                End Sub)
                                                                     UI.Join(10000)
                                                                 End Sub
                ' Shown, as with hideexe=No: showing or hiding the window makes its handle anew
                ' under Mono, and what is sent to it meanwhile is lost.
                Ask("hideexe=No")
                Threading.Thread.Sleep(500)
            End If
            Return ListenPort
        End SyncLock
    End Function

    Private Sub StartProgram()
        Frm = New _VicMainFrm
        MainModule.SetFrm(Frm)
        Frm.UIThread = Frm
        Frm.HTTPListener = New CalneFen.HTTP(Frm)
        Frm.HTTPListener.StartHTTPListener("http://*:" & ListenPort & "/", False)
    End Sub

    ' Each test assembly runs in its own process; its port comes from its name, below the ports
    ' Linux hands out to connections (32768 and up), which another test process may hold.
    Private ReadOnly ListenPort As Integer = 29000 + (Math.Abs(Reflection.Assembly.GetExecutingAssembly.GetName.Name.GetHashCode) Mod 900)

    ''' <summary>
    ''' Sends the query (already URL-encoded where needed) and returns the answer.
    ''' </summary>
    Public Function Ask(Query As String) As String
        Using Client As New WebClient
            Return Client.DownloadString("http://localhost:" & Port() & "/app/?callback=cb&" & Query)
        End Using
    End Function

    ''' <summary>
    ''' The text of the window's log, once the lines already sent to it are in.
    ''' </summary>
    Public Function LogText() As String
        Return Frm.Invoke(New Func(Of String)(Function() Frm.LogMsg.Text))
    End Function

    ''' <summary>
    ''' The result the log shows for the last run of the command (its first line).
    ''' </summary>
    Public Function LastResult(Cmd As String) As String
        Dim Found = Text.RegularExpressions.Regex.Matches(LogText(), "; Command:" & Cmd & "; Command Elapsed Time: [^;]*; Result:([^\r\n]*)")
        Return Found(Found.Count - 1).Groups(1).Value
    End Function

    ''' <summary>
    ''' Waits up to 20 seconds for what a device or the window does after the answer, then checks it.
    ''' </summary>
    Public Sub WaitFor(Check As Func(Of Boolean))
        Dim Start As DateTime = Now
        Do Until Check() Or Now.Subtract(Start).TotalSeconds > 20
            Threading.Thread.Sleep(100)
        Loop
        Xunit.Assert.True(Check())
    End Sub

    ''' <summary>
    ''' A folder for the device files of the stand-ins (VIC_DEVICE_DIR), made when missing.
    ''' </summary>
    Public Function DeviceDir() As String
        Dim Dir As String = Environment.GetEnvironmentVariable("VIC_DEVICE_DIR")
        If String.IsNullOrEmpty(Dir) Then
            Dir = IO.Path.Combine(IO.Path.GetTempPath, "vic-devices")
            Environment.SetEnvironmentVariable("VIC_DEVICE_DIR", Dir)
        End If
        IO.Directory.CreateDirectory(Dir)
        Return Dir
    End Function
End Module
