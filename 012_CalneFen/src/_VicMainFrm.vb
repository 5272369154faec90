' Runs the main window of a tray-resident program that keeps an HTTP and an HTTPS listener open on
' ports read from the application settings. Load reads those ports, subscribes to Windows
' session-switch events, builds the HTTP object with this form and starts both listeners, ending
' the process if either start reports an error; later session switches reopen or close the same
' ports. When the user closes the window it is only hidden, while HideExe, HideLog and MakeTopOnly
' change what is shown and keep the tray menu in step. A filtered copy of the log, opened by
' double-click and closed through the ClearLog button, shares the log area.
Imports CalneFen.MainModule
Imports VIC_Common
Imports System.Net
Imports System.Threading
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Configuration
Imports System.Threading.AutoResetEvent
Imports System.Management
Imports Microsoft.Win32

Public Class _VicMainFrm
    ''' <summary>
    ''' Created in Load with this form passed in, and used by the session-switch handler and by
    ''' FormClosed, so both rely on Load having reached that step.
    ''' </summary>
    Public HTTPListener As HTTP
    Public UIThread As Object
    Public WithEvents LongPollingThread As MainClass
    ''' <summary>
    ''' Every log call in this class goes through this delegate; the first argument is a numeric
    ''' level and the second the text.
    ''' </summary>
    Private LogItMsg As New LogItMsgDel(AddressOf LogItMsgCallBack)
    Public VICSessionID As String
    Public VICSubSessionID As String
    Public ClickOnceParameters As String() = Nothing
    Public cOc As Short = 1 'Number of Click Once Parameters
    ''' <summary>
    ''' Holds "YES" while hidden and "NO" while shown, so that HideExe("Previous") can restore the
    ''' last explicit choice.
    ''' </summary>
    Private CurrentExeDisplay As String
    ''' <summary>
    ''' Set only when the form closes for a reason other than the user closing it.
    ''' </summary>
    Public FormClosingB As Boolean
    Public PrinterList As String = ""

    Private Sub _VicMainFrm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' End stops the whole process at once, so nothing queued on the form after this runs.
        HTTPListener.Dispose() 'Saves the sessions for the next start.
        End
    End Sub
    Private Sub SystemEvents_SessionSwitch(sender As Object, e As SessionSwitchEventArgs)

        ' Keys match the numeric values of SessionSwitchReason and are used only to build the
        ' closing log line.
        Dim ReasonText As New Dictionary(Of Integer, String) From {
            {1, "A session has been connected from the console."},
            {2, "A session has been disconnected from the console."},
            {3, "A session has been connected from a remote connection."},
            {4, "A session has been disconnected from a remote connection."},
            {5, "A user has logged on to a session."},
            {6, "A user has logged off from a session."},
            {7, "A session has been locked."},
            {8, "A session has been unlocked."},
            {9, "A session has changed its status to Or from remote controlled mode."}
        }
        Try
            If e.Reason = SessionSwitchReason.ConsoleConnect Or e.Reason = SessionSwitchReason.RemoteConnect Then
                LogItMsg.Invoke(2, "VIC Exe Listening to Startup Ports after Windows 'Switch Users or Remote Connection Established'")
                ' Or, not OrElse, so the HTTPS start is tried even when the HTTP start has already
                ' returned an error text; an empty return means success.
                If HTTPListener.StartHTTPListener("http://" + VICStartup.HostsAllowed + ":" & VICStartup.StartupPort & "/", False) <> "" Or HTTPListener.StartHTTPListener("https://" + VICStartup.HostsAllowed + ":" & VICStartup.StartupPortSSL & "/", False) <> "" Then
                    LogItMsg.Invoke(1, "Error Listening To Ports after Switch User, Assuming Ports Are Open For This Session.")
                End If
            End If
        Catch ex As Exception
            LogItMsg.Invoke(1, ex.Message)
        End Try

        Try
            ' Only a console disconnect frees the ports, so another session can take them; a
            ' remote disconnect leaves them open.
            If e.Reason = SessionSwitchReason.ConsoleDisconnect Then
                LogItMsg.Invoke(2, "VIC Exe Stopped Listening to Startup Ports after Windows 'Switch Users'")
                HTTPListener.StopHTTPListener(CStr(VICStartup.StartupPort))
                HTTPListener.StopHTTPListener(CStr(VICStartup.StartupPortSSL))
            End If
        Catch ex As Exception
            LogItMsg.Invoke(1, ex.Message)
        End Try

        ' Runs after both Try blocks, so every session switch is logged whether or not the port
        ' handling failed.
        LogItMsg.Invoke(3, "SystemEvents_SessionSwitch Reason#: " & e.Reason & ": " & ReasonText.Item(e.Reason))
    End Sub
    Private Sub _VicMainFrm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        If e.CloseReason = CloseReason.UserClosing Then
            ' Cancelling keeps the window and its listeners alive; a user close only sends it to
            ' the tray.
            e.Cancel = True
            HideExe("Yes")
        Else
            FormClosingB = True
        End If
    End Sub
    ' Mono raises Load again each time the handle is made anew (hiding the window in Load changes
    ' ShowInTaskbar, which does that); the window loads once, as on Windows.
    Private Loaded As Boolean
    Protected Overrides Sub OnLoad(e As EventArgs)
        If Loaded Then Return
        Loaded = True
        MyBase.OnLoad(e)
    End Sub
    Private Sub _VicMainFrm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            My.User.InitializeWithWindowsUser()
            SystemTray.Show()
            BeginInvoke(New MainClass.HideExeDel(AddressOf HideExe), "Yes") 'Once shown: Mono maps a window hidden in Load.
            ' A missing or non-numeric setting throws here; the Catch below logs it and the
            ' listeners are never started.
            VICStartup.StartupPort = Integer.Parse(ConfigurationManager.AppSettings("jaldanix.vic.exe.port").ToString)
            VICStartup.StartupPortSSL = Integer.Parse(ConfigurationManager.AppSettings("jaldanix.vic.exe.sslport").ToString)
            ' The wildcard host makes the prefixes below match requests on any host name.
            VICStartup.HostsAllowed = "*"
            AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch
            Me.Text += " " + System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath).ProductVersion
            'Make me public, I need to have access to my object controls from the module running on a different thread
            UIThread = Me

            SetFrm(Me) 'Enable logging from main to UI Control
            LogItMsg.Invoke(-3, "VIC Exe Starting..:" + FileVersionInfo.GetVersionInfo(Application.ExecutablePath).ProductVersion)
            If My.Application.IsNetworkDeployed Then
                ReadClickOnceParameters()
            End If

            HTTPListener = New HTTP(Me)

            ' A non-empty return from either start ends the process, so a second copy cannot keep
            ' running without its ports.
            If HTTPListener.StartHTTPListener("http://" + VICStartup.HostsAllowed + ":" & VICStartup.StartupPort & "/", False) <> "" Or HTTPListener.StartHTTPListener("https://" + VICStartup.HostsAllowed + ":" & VICStartup.StartupPortSSL & "/", False) <> "" Then
                End
            End If
        Catch ex As Exception
            LogItMsg.Invoke(-3, "VIC Exe Startup Error:" + ex.Message + vbCrLf + ex.Source + vbCrLf + ex.StackTrace)
        End Try

    End Sub
    ' Kept apart so that the load runs where ClickOnce (System.Deployment) is missing.
    Private Sub ReadClickOnceParameters()
        ' Without an activation URI both fields keep their defaults, Nothing and 1.
        If Not IsNothing(My.Application.Deployment.ActivationUri) Then
            If My.Application.Deployment.ActivationUri.Query.Contains("?") And
                My.Application.Deployment.ActivationUri.Query.Contains("&") Then

                ' Query includes its leading "?", so for "?a=1&b=2" the text after the last "?"
                ' splits into "a=1" and "b=2" and cOc becomes 2.
                ClickOnceParameters = My.Application.Deployment.ActivationUri.Query.Split("?"c).Last.Split("&"c)
                cOc = ClickOnceParameters.Count
            ElseIf My.Application.Deployment.ActivationUri.Query.Contains("?") Then
                ' For "?a=1" the split yields an empty first element and "a=1", so cOc becomes 2.
                ClickOnceParameters = My.Application.Deployment.ActivationUri.Query.Split("?"c)
                cOc = ClickOnceParameters.Count
            Else
                ClickOnceParameters = Nothing
                cOc = 1 'Number of Click Once Parameters
            End If
        End If
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Clear the log screen
        LogMsg.Text = ""
        LogItMsgCallBack(-3, "Log Cleared By User")
    End Sub
    Public Sub HideLog(ByVal OnOff As String)
        Try
            Dim tbCounter As Short
            ' Only "YES" and "NO" in any letter case act; any other value leaves the tabs as they
            ' are.
            If OnOff.ToUpper = "YES" Then
                For tbCounter = 0 To (ShownTabs.TabPages.Count - 1)
                    If ShownTabs.TabPages(tbCounter).Text = "Log" Then
                        ShownTabs.TabPages(tbCounter).Parent = HiddenTabs
                        Exit For
                    End If
                Next
            End If
            If OnOff.ToUpper = "NO" Then
                For tbCounter = 0 To (HiddenTabs.TabPages.Count - 1)
                    If HiddenTabs.TabPages(tbCounter).Text = "Log" Then
                        HiddenTabs.TabPages(tbCounter).Parent = ShownTabs
                        Exit For
                    End If
                Next

                ' Camera is moved out and then back after Log so that, once both are shown, Log
                ' comes before Camera in ShownTabs.
                For tbCounter = 0 To (ShownTabs.TabPages.Count - 1)
                    If ShownTabs.TabPages(tbCounter).Text = "Camera" Then
                        ShownTabs.TabPages(tbCounter).Parent = HiddenTabs
                        Exit For
                    End If
                Next

                'should be the log only 
                For tbCounter = 0 To (HiddenTabs.TabPages.Count - 1)
                    If HiddenTabs.TabPages(tbCounter).Text = "Log" Then
                        HiddenTabs.TabPages(tbCounter).Parent = ShownTabs
                        Exit For
                    End If
                Next

                For tbCounter = 0 To (HiddenTabs.TabPages.Count - 1)
                    If HiddenTabs.TabPages(tbCounter).Text = "Camera" Then
                        HiddenTabs.TabPages(tbCounter).Parent = ShownTabs
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            LogItMsg.Invoke(1, "(0-0063)" + vbCrLf + ex.Message + vbCrLf + ex.Source + vbCrLf + ex.StackTrace)
        End Try

    End Sub
    Public Sub MakeTopOnly(ByVal TopOnly As Boolean)
        Try
            ' Index 1 is the Camera page only while Log and Camera are both in ShownTabs, in
            ' that order.
            ShownTabs.SelectedIndex = 1
            ' The tab control is sized to fit the camera image plus a 10-pixel margin, and the
            ' form is then sized to fit the tab control.
            ShownTabs.Width = CameraImage.Left + CameraImage.Width + 10
            ShownTabs.Height = CameraImage.Top + CameraImage.Height + 10
            LogMsg.Width = ShownTabs.Width - (LogMsg.Left * 4)
            LogMsg.Height = ShownTabs.Height
            Me.Width = ShownTabs.Left + ShownTabs.Width
            Me.Height = ShownTabs.Top + ShownTabs.Height
            ' The tray menu check mark is set together with TopMost so the menu always shows the
            ' current state.
            If TopOnly Then
                Me.TopMost = True
                SystemTray.MenuTopMost.Checked = True
            Else
                Me.TopMost = False
                SystemTray.MenuTopMost.Checked = False
            End If

        Catch ex As Exception
            LogItMsg.Invoke(1, "(0-0064)" + vbCrLf + ex.Message + vbCrLf + ex.Source + vbCrLf + ex.StackTrace)
        End Try
    End Sub
    Public Sub HideExe(ByVal OnOff As String)
        Try
            ' Unknown values fall through the Select and change nothing.
            Select Case OnOff.ToUpper
                Case Is = "YES"
                    Me.ShowInTaskbar = False
                    Me.Visible = False
                    CurrentExeDisplay = "YES"
                    SystemTray.MenuShowVic.Text = "&Display VIC"
                Case Is = "NO"
                    Me.Visible = True
                    Me.ShowInTaskbar = True
                    CurrentExeDisplay = "NO"
                    SystemTray.MenuShowVic.Text = "H&ide VIC"
                ' Shows the window without updating CurrentExeDisplay, so a later "Previous"
                ' returns to the last "Yes" or "No" state.
                Case Is = "MAKEVISIBLE"
                    Me.Visible = True
                    Me.ShowInTaskbar = True
                Case Is = "PREVIOUS"
                    ' CurrentExeDisplay is Nothing until the first "Yes" or "No", in which case
                    ' "Previous" shows the window.
                    If CurrentExeDisplay = "YES" Then
                        Me.Visible = False
                        Me.ShowInTaskbar = False
                        CurrentExeDisplay = "YES"
                        SystemTray.MenuShowVic.Text = "&Display VIC"
                    Else
                        Me.Visible = True
                        Me.ShowInTaskbar = True
                        CurrentExeDisplay = "NO"
                        SystemTray.MenuShowVic.Text = "H&ide VIC"

                    End If

            End Select
        Catch ex As Exception
            LogItMsg.Invoke(1, "(0-0065)" + vbCrLf + ex.Message + vbCrLf + ex.Source + vbCrLf + ex.StackTrace)
        End Try
    End Sub
    Private Sub ClearLog_Click(sender As System.Object, e As System.EventArgs) Handles ClearLog.Click
        ' Clear Log
        If ClearLog.Text = "Clear Log" Then
            LogMsg.Clear()
        Else
            ClearLog.Text = "Clear Log"
            FilterTxt.Hide()
            LogMsgSelected.Hide()
        End If

    End Sub
    Private Sub _VicMainFrm_Resize(sender As System.Object, e As System.EventArgs) Handles Me.Resize
        Try
            ' Margins follow the tab control's offset from the form edge; with Left = 12 and a
            ' form width of 800 the tabs become 764 wide.
            ShownTabs.Width = Me.Width - (ShownTabs.Left * 3)
            ShownTabs.Height = Me.Height - (ShownTabs.Top * 5)
            ConnectionImage.Left = ShownTabs.Left
            LogMsg.Width = ShownTabs.Width - (LogMsg.Left * 4)
            LogMsg.Height = ShownTabs.Height - (ShownTabs.Top * 6)
            ' The filtered view is laid exactly over the log box so that showing it replaces the
            ' log on screen.
            LogMsgSelected.Left = LogMsg.Left
            LogMsgSelected.Top = LogMsg.Top
            LogMsgSelected.Width = LogMsg.Width
            LogMsgSelected.Height = LogMsg.Height

        Catch ex As Exception
            LogItMsg.Invoke(1, "(0-0066)" + vbCrLf + ex.Message + vbCrLf + ex.Source + vbCrLf + ex.StackTrace)
        End Try

    End Sub
    Private Sub LogMsg_DoubleClick(sender As System.Object, e As System.EventArgs) Handles LogMsg.DoubleClick
        FilterTxt.Text = LogMsg.SelectedText
        FilterTxt.Visible = True
        ' This label switches ClearLog_Click to its filter-closing branch.
        ClearLog.Text = "Hide Log (Filtered)"
        LogMsgSelected.Clear()
        LogMsgSelected.Visible = True
        For Each line As String In LogMsg.Lines
            ' An empty selection matches every line.
            If line.Contains(LogMsg.SelectedText) Then
                ' Each match is prefixed with a line break, so the filtered text starts with an
                ' empty line.
                LogMsgSelected.Text += vbCrLf + line
            End If
        Next
    End Sub
End Class
