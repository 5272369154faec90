' Runs a Windows service that reads two port numbers from the app settings at start, opens an HTTP
' and an HTTPS listener on them through the HTTP class, and disposes that listener on stop.
' Startup values go into the module-level VICStartup record, which OnStart fills before any
' listener is built. The service object passes itself to SetFrm and to the HTTP constructor.
' ProjectInstaller registers the service for automatic start and picks its run-as account from the
' install parameters.
Imports System.ComponentModel

Public Module CommonStructures
    ''' <summary>
    ''' Module-level, so every part of the program sees the same record; OnStart sets the two ports
    ''' and the host pattern before either listener starts.
    ''' </summary>
    Friend VICStartup As VICStartupInfo
    Structure VICStartupInfo
        Dim StartupPort As Integer
        Dim StartupPortSSL As Integer
        Dim HostsAllowed As String
        Dim MinPort, MaxPort, MinPortSSL, MaxPortSSL As String
    End Structure

End Module

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class _WelneMex
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every log call in this class goes through this delegate to LogItMsgCallBack, with a numeric
    ''' code first and the message text second.
    ''' </summary>
    Dim LogitMsg As LogItMsgDel = AddressOf LogItMsgCallBack
    Public HTTPListener As HTTP
    Public UIThread As Object
    Public WithEvents LongPollingThread As MainClass
    Public VICSessionID As String
    Public VICSubSessionID As String
    ''' <summary>
    ''' Built once per instance from the exe's product version; version 2.0.1 gives "update=2.0.1".
    ''' Under mono-service the base directory has no closing separator, hence Path.Combine.
    ''' </summary>
    Public ClickOnceParameters As String() = New String() _
        {
            "update=" +
            (FileVersionInfo.GetVersionInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                            My.Application.Info.AssemblyName + ".exe")).ProductVersion)
        }
    Public cOc As Short = 1 'Number of Click Once Parameters: the startup MainClass takes ClickOnceParameters like the program's
    Public ServiceMode As Int16 = 1
    Public PrinterList As String = ""
    Public FormClosingB As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' Only one service instance is hosted, and Run blocks until the service control manager
        ' stops it.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New _WelneMex}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            My.User.InitializeWithWindowsUser()

            ' A missing key or a non-numeric value throws here. The Catch below logs it and
            ' throws it on, so the service does not start.
            VICStartup.StartupPort = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings("jaldanix.vic.svc.port").ToString())
            VICStartup.StartupPortSSL = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings("jaldanix.vic.svc.sslport").ToString())
            VICStartup.HostsAllowed = "*"
            UIThread = Me
            SetFrm(Me)
            LogitMsg.Invoke(-3, "VIC Service User Set To: " & My.User.Name)
            HTTPListener = New HTTP(Me)
            ' StartHTTPListener returns an empty string on success and message text otherwise. Or,
            ' unlike OrElse, evaluates both sides, so the HTTPS listener is still attempted after
            ' an HTTP failure. If either call returns text, the error is logged and End halts the
            ' whole process instead of returning from OnStart.
            If ("" <> HTTPListener.StartHTTPListener("http://" & VICStartup.HostsAllowed & ":" & VICStartup.StartupPort & "/", False)) = True Or
                ("" <> HTTPListener.StartHTTPListener("https://" & VICStartup.HostsAllowed & ":" & VICStartup.StartupPortSSL & "/", False)) = True Then
                LogitMsg.Invoke(1, "ERROR starting VIC Service")
                End
            End If

        Catch ex As Exception
            LogitMsg.Invoke(-3, "VIC Service Startup Error:" & ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace)
            ' Rethrowing lets the service controller see the start as failed instead of treating
            ' the service as running.
            Throw
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        Try
            ' Raised before the listener is disposed, so the flag is already set while shutdown
            ' runs.
            FormClosingB = True
            ' The listener is Nothing if OnStart threw before creating it, so the check keeps
            ' Dispose from failing.
            If Not IsNothing(HTTPListener) Then HTTPListener.Dispose()
            LogitMsg(3, "VIC Service Stopped")
        Catch ex As Exception
            ' Errors during stop are only logged and not rethrown, so the stop still completes.
            LogitMsg(1, "(8-0001)" & vbNewLine & ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace)
        End Try
    End Sub
End Class

''' <summary>
''' RunInstaller(True) lets the install tool find and run this installer when the assembly is
''' installed.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserInstaller overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "(VIC) Garnonor Integration Client"
        Me.ServiceInstaller1.Description = "The VIC service must run as the user that originally installed it and must re" +
            "main that user.  To change the User of the VIC Service, Login to Windows as the " +
            "new user and then reinstall the VIC service.  " +
            "  VIC is a platform for hardware integration for Garnonor Systems, Inc. br" +
            "owser based products."
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller

    Protected Overrides Sub OnBeforeInstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnBeforeInstall(savedState)
        ' A named account needs both parameters to be non-empty. A missing parameter comes back as
        ' Nothing, which VB's = treats as equal to "". For example, a user given without a
        ' password falls through to LocalSystem.
        If Not Context.Parameters("user") = "" And Not Context.Parameters("password") = "" Then
            ServiceProcessInstaller1.Account = ServiceProcess.ServiceAccount.User
            ServiceProcessInstaller1.Password = Context.Parameters("password")
            ServiceProcessInstaller1.Username = Context.Parameters("user")
        Else
            ' Username and password are cleared so no stale credentials go with the LocalSystem
            ' account.
            ServiceProcessInstaller1.Account = ServiceProcess.ServiceAccount.LocalSystem
            ServiceProcessInstaller1.Password = Nothing
            ServiceProcessInstaller1.Username = Nothing
        End If

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(sender As Object, e As Configuration.Install.InstallEventArgs) _
        Handles ServiceProcessInstaller1.AfterInstall

    End Sub

    Private Sub ServiceInstaller1_AfterInstall(sender As Object, e As Configuration.Install.InstallEventArgs) _
        Handles ServiceInstaller1.AfterInstall
    End Sub

End Class
