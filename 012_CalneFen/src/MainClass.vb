Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports vic_common
Imports vic_common.CommonStructures 'So structures can be accessedwithout full path name
Imports Progress.Open4GL
Imports Progress.Open4GL.Exceptions
Imports System
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Text
Imports Microsoft.Win32
Imports vic_common.CMDsClass

Partial Public Class MainClass
    Inherits VICCmdTables
    Implements IDisposable
    ''' <summary>
    ''' Shared long-polling table taken from the HTTP listener in Initialize. Each row holds an
    ''' event list, a device list, session, subsession and the owning MainClass, in the column order
    ''' that Rows.Add in URLtoCMDorSetting uses. Code that changes the table, or scans it for a data
    ''' arrival, takes SyncLock on the table itself. It stays Nothing when the parent has no UI
    ''' thread or listener, and ProcessLongPolling then only logs that no subscriptions exist.
    ''' </summary>
    Private EventSubscriptions As DataTable
    ''' <summary>
    ''' Product comes from the first path segment of each HTTP request and ConnectStr from an
    ''' "appserver" key. Initialize blanks both before anything reads them.
    ''' </summary>
    Public AppServerConnection As ConnectionInfo
    Public Structure ConnectionInfo
        Dim Product As String
        Dim ConnectStr As String
    End Structure
    Public vbvicCmdTable As New DataTable
    Public vbParamsTable As New DataTable
    Public vbvicCmdJumpTable As New DataTable
    ''' <summary>
    ''' Holds commands in Tables(0), parameters in Tables(1) and jumps in Tables(2), the indexes
    ''' that CreateCmd, CreateParam and CreateCmdJump write to. Initialize replaces it from the base
    ''' class only while it has no tables, so a dataset handed to the second constructor is kept.
    ''' </summary>
    Public vbvicCmdsDataSet As New DataSet("Cmds")
    Public ParentObj As Object
    ''' <summary>
    ''' Self reference used for late-bound calls such as MainClassObj.ParentObj in LogItMsg and
    ''' MainClassObj.FinalResponsCmdCreated in DLLProcessCmds.
    ''' </summary>
    Public MainClassObj As Object = Me
    ''' <summary>
    ''' ReturnHTMLResponse sets this True as soon as it starts replying, and each ProcessHTMLRequest
    ''' resets it. Together with RequestViaHTTP it keeps a second reply from being written to the
    ''' same context, unless NewFinalResponse forces one.
    ''' </summary>
    Public HTMLReturned As Boolean = False
    Public UIThread As Object
    Public Cmd As New CmdsClass(Me)
    ''' <summary>
    ''' Text placed after "success": when no JSON command produced a result. ReturnHTMLResponse
    ''' resets it to "true" after every reply except on the PING thread, and an unsubscribe replaces
    ''' it with UnSubScribeResponse for that reply.
    ''' </summary>
    Public DefaultJSONResponse As String = "true"
    Public ThreadName As String = ""
    ''' <summary>
    ''' Created stopped, with infinite due time and period. EnableEventTimer arms it with the repeat
    ''' interval, and EventTimerCallBack stops it first and re-arms it only while a repeat is still
    ''' pending.
    ''' </summary>
    Public WithEvents EventTimer As New System.Threading.Timer(AddressOf EventTimerCallBack, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    ''' <summary>
    ''' A subscribe key that carries a timeout arms this as a one-shot (period -1), so
    ''' HTTPLongPollListenTimeOut answers the held long-poll request once. Unsubscribe and Dispose
    ''' stop it with Change(-1, -1).
    ''' </summary>
    Public WithEvents LongPollingTimer As New System.Threading.Timer(AddressOf HTTPLongPollListenTimeOut, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    ''' <summary>
    ''' The context whose Response ReturnHTMLResponse writes. It outlives the call that set it, so a
    ''' request held open by a subscription can be answered later, either by another instance's
    ''' ProcessLongPolling or by the long-poll timer.
    ''' </summary>
    Public HTMLContext As System.Net.HttpListenerContext
    Public EndWaitFor As Boolean = False
    Public FinalResponsCmdCreated As Boolean
    Public SessionID As String = ""
    Public SubSessionID As String = ""
    Public TenantID As String = ""
    Public AjaxCallBack As String = ""
    ''' <summary>
    ''' When True, ReturnHTMLResponse does not dispose this instance after replying, and Dispose
    ''' only clears the command rows. The same object can then serve later requests on its thread.
    ''' </summary>
    Public KeepThreadAlive As Boolean
    Public Routine As String 'Holds the first part of any request that starts with only one vertical bar.
    Public LastRoutineRun As String
    ''' <summary>
    ''' Three states matter: "interval Tab maximum-age Tab start-time" while a repeat is pending, ""
    ''' when none is pending, and Nothing while a subscription holds the request open.
    ''' ProcessHTMLRequest and EventTimerCallBack branch on these states.
    ''' </summary>
    Public RepeatRequest As String = "" 'VICCommon will set this table with a list of commands to process after the incoming request is processed.
    Public CMDStartTime As DateTime 'Used to calculate how long it takes to process all cmds in a group.
    Public PrevCMDGrp As String 'Used to restart applications when a Response is requested from anotherr app
    Public processedlongpolling As Boolean
    Public NewFinalResponse As Boolean = False
    Public UnSubScribeResponse As String = "true"
    ''' <summary>
    ''' Set to the current time whenever a request names the PING thread.
    ''' </summary>
    Private PingLastTime As DateTime = Nothing 'Used to calculate how log since last PING was received
    Private PingLastTimeIntv As Long
    Private ReadOnly vicCommonAppDataPath As String = "jaldanix.vic.commonappdata.path"
    ''' <summary>
    ''' Identifier of the command most recently created from a request key. A jump key attaches its
    ''' jump to this identifier, so in a request a jump must come after the command it belongs to.
    ''' </summary>
    Private LastCmdIdent As Int16
    ''' <summary>
    ''' Created by the first SpawnAppServ call and reused for every later app server request from
    ''' this instance.
    ''' </summary>
    Private AnAppServerRequest As AppServerThread = Nothing
    ''' <summary>
    ''' True while ProcessHTMLRequest runs, and set by EventTimerCallBack before its deferred reply.
    ''' ReturnHTMLResponse writes only while this is True and no reply has gone out, or when
    ''' NewFinalResponse is set.
    ''' </summary>
    Private RequestViaHTTP As Boolean
    ''' <summary>
    ''' Kept between calls, so ProcessHTMLRequest(Nothing) parses the last stored request again.
    ''' </summary>
    Private HTTPContextRequest As System.Net.HttpListenerRequest = Nothing
    Friend DLLInstance = Nothing
    ' Each MainClass is told apart by its hash (kept threads, the listener's collection, the pinging
    ' thread): Mono makes a hash from the object's address, which a later object can share while
    ' this one lives.
    Private Shared Instances As Integer
    ''' <summary>
    ''' Interlocked.Increment hands out 1, 2, 3 and so on in creation order, even when several
    ''' threads construct instances at once, so no two instances report the same hash.
    ''' </summary>
    Private ReadOnly InstanceHash As Integer = Interlocked.Increment(Instances)
    Public Overrides Function GetHashCode() As Integer
        Return InstanceHash
    End Function

    ''' <summary>
    ''' Every log line from this class goes through this delegate to MainModule.LogItMsgCallBack.
    ''' </summary>
    Private LogitMsgR As MainModule.LogItMsgDel = AddressOf MainModule.LogItMsgCallBack
    ''' <summary>
    ''' Each message starts with this instance's hash: hash 7 with ErrNo "0-0001" gives "7 -
    ''' (0-0001)" followed by the exception message, and the global StackTrace switch adds source
    ''' and stack. Under the HTTP listener, the instance registered as the pinging thread is silent
    ''' unless LogsLevel is at least 4 or negative.
    ''' </summary>
    Public Sub LogItMsg(ErrLev As Int16, ErrNo As String, Ex As Exception)
        If MainClassObj.ParentObj.GetType.ToString Like "*.HTTP" Then
            If ParentObj.PingingThreadHash <> GetHashCode Or LogsLevel >= 4 Or LogsLevel < 0 Then
                If StackTrace Then
                    LogitMsgR.Invoke(ErrLev, GetHashCode & " - (" & ErrNo & ")" & vbCrLf & Ex.Message & vbCrLf & Ex.Source & vbCrLf & Ex.StackTrace)
                Else
                    LogitMsgR.Invoke(ErrLev, GetHashCode & " - (" & ErrNo & ")" & vbCrLf & Ex.Message)
                End If
            End If
        Else
            If StackTrace Then
                LogitMsgR.Invoke(ErrLev, GetHashCode & " - (" & ErrNo & ")" & vbCrLf & Ex.Message & vbCrLf & Ex.Source & vbCrLf & Ex.StackTrace)
            Else
                LogitMsgR.Invoke(ErrLev, GetHashCode & " - (" & ErrNo & ")" & vbCrLf & Ex.Message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the same filter as the exception overload, except that a negative ErrLev, rather than a
    ''' negative LogsLevel, lets a message through. Calls such as LogItMsg(-3, ...) are therefore
    ''' written even from the pinging instance.
    ''' </summary>
    Public Sub LogItMsg(ErrLev As Int16, Txt As String)
        If MainClassObj.ParentObj.GetType.ToString Like "*.HTTP" Then
            If ParentObj.PingingThreadHash <> GetHashCode Or LogsLevel >= 4 Or ErrLev < 0 Then
                LogitMsgR.Invoke(ErrLev, GetHashCode & " - " & Txt)
            End If
        Else
            LogitMsgR.Invoke(ErrLev, GetHashCode & " - " & Txt)
        End If
    End Sub
    Public Shared DLLObjLock As Object = New Object
    Public Shared PrtDLLObjLock As Object = New Object
    Private Shared XMLObjLock As Object = New Object 'Used to lock File from Hammering by many threads
    ''' <summary>
    ''' Runs the "Main" command group against this instance's own freshly built command dataset.
    ''' </summary>
    Public Sub New(iParentObj As Object, InitStartup As Boolean, iThreadName As String)
        Initialize(iParentObj, InitStartup, iThreadName, "Main")
    End Sub
    Public Sub New(iParentObj As Object, InitStartup As Boolean, iThreadName As String, Menu2Run As String, ivbvicCmdsDataSet As DataSet)
        ' Works on a copy, so processing here leaves the caller's dataset alone. After Initialize
        ' has run its startup commands, a copy of the processed state is handed back to the
        ' parent.
        vbvicCmdsDataSet = ivbvicCmdsDataSet.Copy
        Initialize(iParentObj, InitStartup, iThreadName, Menu2Run)
        iParentObj.vbvicCmdsDataSet = vbvicCmdsDataSet.copy()
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order: restore saved sessions (startup only), take session ids from the
    ''' parent, build the command tables, read and update the service registry keys (startup only),
    ''' then gather startup arguments and process the requested group. The session-file stage has
    ''' its own Try, so a failure there does not stop table creation.
    ''' </summary>
    Public Sub Initialize(iParentObj As Object, InitStartup As Boolean, iThreadName As String, Menu2Run As String)

        Dim SystemKey As RegistryKey = Nothing
        Dim ControlSetKey As RegistryKey = Nothing
        Dim ServicesKey As RegistryKey = Nothing
        Dim VicServiceKey As RegistryKey = Nothing
        Dim VicServiceKeyWritable As RegistryKey = Nothing
        Dim ServicesKeyWritable As RegistryKey = Nothing
        Dim RegSoft As RegistryKey = Nothing
        Dim RegSoftJALDANIX As RegistryKey = Nothing
        Dim RegSoftVSIMExeVIC As RegistryKey = Nothing
        Dim CommandLineArgsExePath As String = ""
        Dim CmdsLineArgs() As String
        Dim ArgsLen As Int16
        Dim ThisArg As Int16
        Dim SessionFilePath As String = ""
        Dim SessionTable As DataTable = Nothing
        Dim SessionTableOld As DataTable = Nothing
        Dim ThisUser As String = ""

        ParentObj = iParentObj
        ThreadName = iThreadName
        
        '=======================
        '=====Get Oustanding Cmds from last time application closed. = Only for VIC EXE Startup.
        '======================
        Try
            SessionFilePath = ReplaceEnviromentVars("%temp%\calnefen.xml")
            ' Only a startup instance imports the session file, and any other instance deletes a
            ' leftover one. A file written by SaveSession is therefore consumed at most once.
            If InitStartup And IO.File.Exists(SessionFilePath) Then
                SessionTable = ParentObj.GetSessionTable
                SessionTableOld = ParentObj.GetSessionTableOld
                SyncLock XMLObjLock 'Wait for calnefen.xml to be released by other threads thata may be reading it at the same time.
                    Try
                        ' The file is first read with the current schema, and read errors are
                        ' ignored. If that yields no rows, it is read again into the older table
                        ' and only SessionID and ConnectStr are carried over, with no connection
                        ' object and ConnectionUsed False.
                        SessionTable.ReadXml(SessionFilePath)
                    Catch ex As Exception

                    End Try
                    If SessionTable.Rows.Count = 0 Then
                        SessionTableOld.ReadXml(SessionFilePath)
                        For Each SessionRow As DataRow In SessionTableOld.Rows
                            Dim TempSessionRow As DataRow
                            TempSessionRow = SessionTable.NewRow()
                            TempSessionRow.Item("SessionID") = SessionRow.Item("SessionID")
                            TempSessionRow.Item("ConnectStr") = SessionRow.Item("ConnectStr")
                            TempSessionRow.Item("ConnectionObj") = Nothing
                            TempSessionRow.Item("ConnectionUsed") = False
                            SessionTable.Rows.Add(TempSessionRow)
                            SessionTable.AcceptChanges()
                        Next
                        SessionTableOld.Dispose()
                    End If
                    IO.File.Delete(SessionFilePath)
                End SyncLock
                LogItMsg(3, "Auto VIC Update, Rows imported from XML File:" & SessionTable.Rows.Count)
            Else
                If IO.File.Exists(SessionFilePath) = True Then
                    IO.File.Delete(SessionFilePath)
                End If
            End If
            ThisUser = My.User.Name.Replace(My.Computer.Name & "\", ".\")
        Catch ex As Exception
            ' A file that fails to import is still deleted, so the same file cannot fail every
            ' later startup.
            IO.File.Delete(SessionFilePath)
            LogItMsg(1, "0-0112", ex)
        End Try

        Try

            AppServerConnection.Product = ""
            AppServerConnection.ConnectStr = ""
            If Not IsNothing(ParentObj) Then
                If Not IsNothing(ParentObj.UIThread) Then
                    UIThread = ParentObj.UIThread
                    ' A parent MainClass is recognised by its type name (ToString ends in
                    ' ".MAINCLASS") and passes on its own session ids. Any other parent supplies
                    ' them from its UI thread's session fields.
                    If ParentObj.ToString().ToUpper Like "*.MAINCLASS" Then
                        SessionID = ParentObj.SessionID
                        SubSessionID = ParentObj.SubSessionID
                    Else
                        SessionID = UIThread.VICSessionID
                        SubSessionID = UIThread.VICSubSessionID
                    End If
                    If Not IsNothing(UIThread.HttpListener) Then EventSubscriptions = UIThread.HttpListener.GetLogPollingTable
                    ' Named threads are registered with the listener, so this instance survives
                    ' its first reply.
                    If iThreadName <> "" Then
                        SetKeepThreadAlive(True, iThreadName)
                    End If
                End If
            End If
            ' The base class builds the tables, and the three table fields are then read back from
            ' it.
            CreatevicTables()
            vbvicCmdTable = GetvbvicCmdTable
            vbParamsTable = GetvbParamsTable
            vbvicCmdJumpTable = GetvbvicCmdJumpTable
            If vbvicCmdsDataSet.Tables.Count = 0 Then vbvicCmdsDataSet = GetvbvicCmdsDataSet
            ' Registry work happens only for the startup instance.
            If InitStartup Then
                Try
                    ' Walks HKLM\System\CurrentControlSet\Services. If Services opens writable,
                    ' the service subkey is created or opened for writing and also used for
                    ' reading. Otherwise it is opened read-only and writable separately, and a
                    ' failure anywhere falls back to read-only handles in the Catch.
                    SystemKey = Registry.LocalMachine.OpenSubKey("System")
                    If Not IsNothing(SystemKey) Then ControlSetKey = SystemKey.OpenSubKey("CurrentControlSet")
                    If Not IsNothing(ControlSetKey) Then ServicesKey = ControlSetKey.OpenSubKey("Services")
                    Try
                        If Not IsNothing(ControlSetKey) Then ServicesKeyWritable = ControlSetKey.OpenSubKey("Services", True)
                    Catch
                    End Try
                    If IsNothing(ServicesKeyWritable) Then
                        If Not IsNothing(ServicesKey) Then VicServiceKey = ServicesKey.OpenSubKey("JALDANIX VIC Service", False)
                        If IsNothing(VicServiceKeyWritable) Then VicServiceKeyWritable = ServicesKey.OpenSubKey("JALDANIX VIC Service", True)
                    Else
                        VicServiceKeyWritable = ServicesKeyWritable.CreateSubKey("JALDANIX VIC Service", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                        VicServiceKey = VicServiceKeyWritable
                    End If
                Catch ex As Exception
                    ' The fallback keeps read-only handles, so the logging further down can still
                    ' show the service's ObjectName.
                    If Not IsNothing(ControlSetKey) And IsNothing(ServicesKey) Then ServicesKey = ControlSetKey.OpenSubKey("Services", False)
                    If Not IsNothing(ServicesKey) And IsNothing(VicServiceKey) Then VicServiceKey = ServicesKey.OpenSubKey("JALDANIX VIC Service", False)
                End Try
                If Not IsNothing(VicServiceKey) Then
                    If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) = True Then
                        LogItMsg(3, "User is Elevated Admin:" & ThisUser & " Service User:" & VicServiceKey.GetValue("ObjectName"))
                    End If
                Else 'Request to run Exe version of Vic
                    If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) = True Then
                        LogItMsg(3, "User is Elevated Admin:" & ThisUser)
                    End If
                End If
                'Get first Level of Exe Path
                'HKEY_LOCAL_MACHINE\SOFTWARE\JALDANIX\JALDANIX VIC
                Try
                    ' CreateSubKey needs the writable Software key. When opening it raises
                    ' SecurityException, the keys are only opened, which leaves them Nothing if
                    ' they do not exist yet.
                    RegSoft = Registry.LocalMachine.OpenSubKey("Software", True)
                    If Not IsNothing(RegSoft) Then RegSoftJALDANIX = RegSoft.CreateSubKey("JALDANIX")
                    If Not IsNothing(RegSoftJALDANIX) Then RegSoftVSIMExeVIC = RegSoftJALDANIX.CreateSubKey("JALDANIX VIC")
                Catch ex As System.Security.SecurityException
                    RegSoft = Registry.LocalMachine.OpenSubKey("Software")
                    If Not IsNothing(RegSoft) Then RegSoftJALDANIX = RegSoft.OpenSubKey("JALDANIX")
                    If Not IsNothing(RegSoftJALDANIX) Then RegSoftVSIMExeVIC = RegSoftJALDANIX.OpenSubKey("JALDANIX VIC")
                End Try
                If Not IsNothing(RegSoftVSIMExeVIC) Then
                    Dim Upgrade As Boolean = False
                    ' An UPGRADE argument, in any letter case, suppresses the command-line
                    ' arguments stored in the registry.
                    For Each sArg As String In My.Application.CommandLineArgs
                        If sArg.ToUpper = "UPGRADE" Then
                            Upgrade = True
                        End If
                    Next
                    If Upgrade = False Then
                        CommandLineArgsExePath = RegSoftVSIMExeVIC.GetValue("CommandLineArgsExe")
                    End If
                End If
                ' The service key is updated only when it could be opened for writing.
                If InitStartup And Not IsNothing(VicServiceKeyWritable) Then
                    'C59893
                    'Gracefully updating Registry with current Load information for now ONLY IF ONE EXISTS
                    If UCase(VicServiceKey.GetValue("ObjectName")) = ThisUser.ToUpper Then
                        VicServiceKeyWritable.SetValue("ImagePath", My.Application.Info.DirectoryPath & "\" & "WelneMex.exe")
                        Dim KeySecurity As New System.Security.AccessControl.RegistrySecurity
                        Dim AccessRule As System.Security.AccessControl.RegistryAccessRule
                        AccessRule = New System.Security.AccessControl.RegistryAccessRule(My.User.Name, System.Security.AccessControl.RegistryRights.FullControl,
                                                                                System.Security.AccessControl.InheritanceFlags.ContainerInherit, System.Security.AccessControl.PropagationFlags.None,
                                                                                System.Security.AccessControl.AccessControlType.Allow)
                        KeySecurity.AddAccessRule(AccessRule)
                        VicServiceKeyWritable.SetAccessControl(KeySecurity)
                        VicServiceKeyWritable.SetValue("ImagePath", My.Application.Info.DirectoryPath & "\" & "WelneMex.exe")
                    End If
                    ' Only a ClickOnce-deployed process records its update location.
                    If My.Application.IsNetworkDeployed Then
                        SetUpdateURI(VicServiceKeyWritable)
                    End If
                    Dim ServiceRunning As Boolean = False
                    ' The service version is written only while a process with the service
                    ' executable's name is running. The version is read from the file in this
                    ' application's folder.
                    Dim processlist() As Process = System.Diagnostics.Process.GetProcesses
                    For Each theprocess As Process In processlist
                        If theprocess.ProcessName.ToUpper = "WELNEMEX" Then
                            ServiceRunning = True
                        End If
                    Next
                    If ServiceRunning Then
                        VicServiceKeyWritable.SetValue("VersionService", FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "WelneMex.exe").ProductVersion)
                    End If
                    ' Flush commits the values written above.
                    VicServiceKeyWritable.Flush()
                Else
                    ' Without a writable key, only the elevation state and service account are
                    ' logged. Reading ObjectName from a missing key is caught and logged as unable
                    ' to read the registry.
                    If InitStartup Then
                        Try
                            If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) = True Then
                                LogItMsg(3, "User is Elevated Admin:" & ThisUser & " Service User:" & VicServiceKey.GetValue("ObjectName") & " Registry object opened:" & Not IsNothing(VicServiceKeyWritable))
                            Else
                                LogItMsg(3, "User is *NOT* Elevated Admin:" & ThisUser & " Service User:" & VicServiceKey.GetValue("ObjectName") & " Registry object opened:" & Not IsNothing(VicServiceKeyWritable))
                            End If
                        Catch ex As Exception
                            LogItMsg(3, "User is *NOT* Elevated Admin:" & ThisUser & " Unable to Read Registry")
                        End Try
                    End If
                End If
                ' Each handle that was opened is closed, and close errors are ignored.
                Try
                    If Not IsNothing(SystemKey) Then SystemKey.Close()
                    If Not IsNothing(ControlSetKey) Then ControlSetKey.Close()
                    If Not IsNothing(ServicesKey) Then ServicesKey.Close()
                    If Not IsNothing(ServicesKeyWritable) Then ServicesKeyWritable.Close()
                    If Not IsNothing(VicServiceKey) Then VicServiceKey.Close()
                    If Not IsNothing(VicServiceKeyWritable) Then VicServiceKeyWritable.Close()
                Catch ex As Exception

                End Try

            End If
            ' Startup arguments are gathered when any source exists: the process command line,
            ' ClickOnce parameters (the cOc count), arguments stored in the registry, or a parent
            ' MainClass.
            If InitStartup And (My.Application.CommandLineArgs.Count > 0 Or UIThread.cOc > 0 Or
                CommandLineArgsExePath <> "" Or ParentObj.ToString().ToUpper Like "*.MAINCLASS") Then 'If this is an ClickOnce Execute, they may just be a command line args in clickonce parms from an started pfffffrom the web page.
                Dim ArgsLength As Int16
                Dim CmdArray() As String = Nothing
                ' ReDim takes an upper bound, so the array gets one slot more than there are
                ' arguments. For two command-line arguments, ReDim CmdArray(2) gives three slots
                ' with the last left Nothing, and SetAppServerConnectionVals skips Nothing
                ' entries.
                If IsNothing(UIThread.ClickOnceParameters) Then
                    ArgsLength = My.Application.CommandLineArgs.ToArray.Length
                    ReDim CmdArray(ArgsLength)
                Else
                    ' ClickOnce parameters go after the command-line slots, and the whole array is
                    ' URL-decoded before the command-line arguments are copied to the front. Only
                    ' the ClickOnce values are therefore decoded here.
                    ArgsLength = My.Application.CommandLineArgs.ToArray.Length + UIThread.ClickOnceParameters.length
                    ReDim CmdArray(ArgsLength)
                    UIThread.ClickOnceParameters.copyTo(CmdArray, My.Application.CommandLineArgs.ToArray.Length)
                    For ArgCntr As Integer = 0 To CmdArray.Length - 1
                        CmdArray(ArgCntr) = System.Net.WebUtility.UrlDecode(CmdArray(ArgCntr))
                    Next
                End If
                If My.Application.CommandLineArgs.Count > 0 Then
                    My.Application.CommandLineArgs.ToArray.CopyTo(CmdArray, 0)
                End If
                If CommandLineArgsExePath <> "" Then
                    ' Stored arguments are split on single spaces and appended. A three-slot array
                    ' plus "a=1 b=2" is widened to upper bound 4, and slots 3 and 4 receive "a=1"
                    ' and "b=2".
                    CmdsLineArgs = CommandLineArgsExePath.Split(" ")
                    ArgsLen = CmdArray.Length
                    ReDim Preserve CmdArray(ArgsLen + CmdsLineArgs.Length - 1)
                    For ThisArg = ArgsLen To ArgsLen + CmdsLineArgs.Length - 1
                        CmdArray(ThisArg) = CmdsLineArgs(ThisArg - ArgsLen)
                    Next
                End If
                LogItMsg(3, "Exe CommandLine Args From Registry " & CommandLineArgsExePath)
                If CmdArray.Length > 0 Then
                    ' A placeholder session id is set before the arguments become commands,
                    ' because CreateCmd stamps each row with the current SessionID.
                    If SessionID = "" Then
                        SessionID = "InitializingSession"
                    End If
                    SetAppServerConnectionVals(CmdArray)
                    ' The app server is called only when the arguments named a routine or came
                    ' from the registry.
                    If Routine <> "" Or CommandLineArgsExePath <> "" Then
                        SpawnAppServ()
                    End If
                    ' Runs the group named by Menu2Run over the commands the arguments created.
                    Cmd.ProcessCmds(Menu2Run, vbvicCmdsDataSet, Me.ToString) 'Process Cmds so App Servers can start up or CMDs can be run.
                    LogItMsg(-3, "VIC Initial Startup Commands Processed")
                End If
            End If
            LogItMsg(3, "VIC MainClass Startup (Menu:  " & Menu2Run & ", Hash: " & GetHashCode() & ")")
        Catch ex As Exception
            LogItMsg(1, "0-0001", ex)
        End Try
    End Sub

    ' Kept apart so that Initialize runs where ClickOnce (System.Deployment) is missing.
    Private Sub SetUpdateURI(VicServiceKeyWritable As RegistryKey)
        ' Stores the ClickOnce update location without its query string, taking the text before
        ' the first "?".
        VicServiceKeyWritable.SetValue("UpdateURI", Deployment.Application.ApplicationDeployment.CurrentDeployment.UpdateLocation.AbsoluteUri.Split("?")(0))
    End Sub

    'This fucntion calls the XML file thats created upon exit so a new CALNEFEN can read it to load all session variables from Apps to VIC.
    Public Sub SaveSession(SessionInfo As DataTable)
        ' Connection objects are blanked and the change accepted before writing, so the file
        ' carries only the session values Initialize restores. The caller's table is changed as
        ' well. Nothing is written for an empty table, so the next startup finds no file.
        Try
            SyncLock XMLObjLock 'Only one user at a time can access XML file
                For Each newSession2ThreadTableRow As DataRow In SessionInfo.Rows
                    newSession2ThreadTableRow("ConnectionObj") = Nothing
                Next
                SessionInfo.AcceptChanges()
                If SessionInfo.Rows.Count > 0 Then
                    SessionInfo.WriteXml(ReplaceEnviromentVars("%temp%\calnefen.xml"))
                End If
                LogItMsg(3, "Auto VIC Update, Rows Exported To XML File:" & SessionInfo.Rows.Count)
            End SyncLock
        Catch ex As Exception
            LogItMsg(3, "Error Exporting Session Data to XML file for the purpose of session transfer to newly restarted VIC.")
        End Try
    End Sub

    'This call PRocesses all Commands loaded in a dataset of commands or params. Both Server and VIM will have this load 
    'Cmds in a dataset hirerachy the Main Control Class for processing.
    Public Function DLLProcessCmds(CmdGroup As String, ivbvicCmdsDataSet As DataSet)
        Dim RetVicCmdsDataSet As DataSet = Nothing
        Try
            ' Each call runs the group through its own CmdsClass, which is separate from the Cmd
            ' field and disposed afterwards. The result is the processor's returned dataset, or
            ' Nothing when processing throws.
            MainClassObj.FinalResponsCmdCreated = False
            Dim CmdsProcess As New CmdsClass(Me)
            RetVicCmdsDataSet = CmdsProcess.ProcessCmds(CmdGroup, ivbvicCmdsDataSet)
            CmdsProcess.Dispose()
            Return RetVicCmdsDataSet
        Catch ex As Exception
            LogItMsg(1, "0-0002", ex)
            Return RetVicCmdsDataSet
        End Try
    End Function

    ''' <summary>
    ''' CMDBUNDLE, as JalnoDex.Bundler runs it: the group named by the first parameter runs through
    ''' a new CmdsClass under the thread name in the second.
    ''' </summary>
    Public Function ProcessCmd(Cmd As String, Params() As DataRow) As String
        Try
            Dim BundleCmds As New CmdsClass(Me)
            BundleCmds.ProcessCmds(Params(1)("VarChar"), Params(0)("VarChar"), True, vbvicCmdsDataSet)
            ' "OK" once the group has run. On failure, the exception text becomes the command's
            ' result instead.
            Return "OK"
        Catch ex As Exception
            LogItMsg(1, "0-0115", ex)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Registers this instance with the HTTP listener found up the ParentObj chain. It adds one
    ''' Thread row per name and instance hash to DLLInstanceTable, and one row per name and session
    ''' to Session2ThreadTable. Each insert is preceded by a lookup, so repeated calls add nothing.
    ''' With no listener in the chain it returns without changing KeepThreadAlive.
    ''' </summary>
    Public Sub SetKeepThreadAlive(KeepMeAlive As Boolean, ThreadName As String)
        Try
            Dim ThisParent As Object = Nothing
            Dim DLLFound(), Session2ThreadFound() As DataRow
            ThisParent = ParentObj
            Do Until ThisParent.GetType.ToString Like "*.HTTP" Or IsNothing(ThisParent)
                ThisParent = ThisParent.ParentObj
            Loop
            If Not ThisParent.GetType.ToString Like "*.HTTP" Then Exit Sub
            KeepThreadAlive = KeepMeAlive
            If KeepMeAlive Then
                ' The owner hash in the filter lets two instances keep threads of the same name
                ' without one hiding the other.
                DLLFound = ThisParent.DLLInstanceTable.Select("ObjectName = '" & ThreadName & "' and ObjectType = 'Thread' And ObjectOwnerHash = '" & GetHashCode & "'")
                If Not IsNothing(DLLFound) Then
                    If DLLFound.Length = 0 Then
                        Dim TempRow As DataRow
                        SyncLock ThisParent.DLLInstanceTable
                            TempRow = ThisParent.DLLInstanceTable.NewRow
                            TempRow.Item("ObjectName") = ThreadName
                            TempRow.Item("ObjectType") = "Thread"
                            ' Stores this instance itself as the handle.
                            TempRow.Item("ObjectHandle") = Me
                            TempRow.Item("ObjectOwnerHash") = GetHashCode()
                            ThisParent.DLLInstanceTable.Rows.Add(TempRow)
                            ThisParent.DLLInstanceTable.AcceptChanges()
                            LogItMsg(3, "Keeping Thread Alive for " & ThreadName)
                        End SyncLock
                    End If
                End If
                ' The session mapping is skipped while SessionID is empty.
                If SessionID <> "" And Not IsNothing(SessionID) Then
                    Session2ThreadFound = ThisParent.Session2ThreadTable.Select("ObjectName = '" & ThreadName & "' and SessionID = '" & SessionID & "'")
                    If Not IsNothing(Session2ThreadFound) Then
                        If Session2ThreadFound.Length = 0 Then
                            Dim TempRow As DataRow
                            SyncLock ThisParent.Session2ThreadTable
                                TempRow = ThisParent.Session2ThreadTable.NewRow
                                TempRow.Item("ObjectName") = ThreadName
                                TempRow.Item("SessionID") = SessionID
                                ThisParent.Session2ThreadTable.Rows.Add(TempRow)
                                ThisParent.Session2ThreadTable.AcceptChanges()
                            End SyncLock
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors on the PING thread are not logged.
            If ThreadName <> "PING" Then LogItMsg(1, "0-0003", ex)
        End Try
    End Sub

    ''' <summary>
    ''' This call processes data arrived from external hardware in NEW instance of Maincalss Object
    ''' </summary>
    ''' <param name="DataThatArrived"></param>
    ''' <remarks></remarks>
    Public Sub ProcessDataArrivedNewProcess(DataThatArrived As String)
        ' A fresh non-startup instance with no thread name does the work, so this instance's
        ' command dataset and session fields stay as they were. KeepThreadAlive is forced False so
        ' that Dispose runs its full teardown.
        Try
            Dim DataArrivedMainClass As New MainClass(Me, False, "")
            LogItMsg(3, "Spawning New MainClass to Handle DataArrived Processing: " & DataThatArrived & " (" & DataArrivedMainClass.GetHashCode & ")")
            DataArrivedMainClass.ProcessDataArrived(DataThatArrived, Nothing)
            DataArrivedMainClass.KeepThreadAlive = False
            DataArrivedMainClass.Dispose()
        Catch ex As Exception
            LogItMsg(1, "0-0004", ex)
        End Try
    End Sub

    ''' <summary>
    ''' This call processes data arrived from external hardware in same instance of Maincalss Object
    ''' </summary>
    ''' <param name="DataThatArrived"></param>
    ''' <remarks></remarks>
    Public Sub ProcessDataArrived(DataThatArrived As String, FileName As String)

        Dim LastCmd As Int16
        Dim DataArrivedRow As DataRow = Nothing
        Dim DataArrivedRows() As DataRow = Nothing
        Dim CmdResult As String = ""
        Dim DeviceName As String
        Dim DataArrivedRoutines As DataTable
        Dim RoutineRows() As DataRow
        Dim SubscribedDevice As String
        Try
            ' The arrival is three fields split on vbBack: location, data and type. The location,
            ' with "localhost:" replaced by this computer's name, is the device name; for example,
            ' "localhost:COM3" on PC1 becomes "PC1:COM3".
            DeviceName = DataThatArrived.Split(vbBack)(0).Replace("localhost:", My.Computer.Name & ":")
            DataArrivedRoutines = ParentObj.UIThread.HttpListener.GetDataArrivedRoutinesTable
            ' Routines registered for the exact device take priority. When there are none, rows
            ' with an empty Device act as a catch-all.
            RoutineRows = DataArrivedRoutines.Select("Device = '" & DeviceName & "'")
            If IsNothing(RoutineRows) Then
                RoutineRows = DataArrivedRoutines.Select("Device = ''") 'Determine if any Device connects raise an Event no longer listening for
            Else
                If RoutineRows.Length = 0 Then
                    RoutineRows = DataArrivedRoutines.Select("Device = ''") 'Determine if any Device connects raise an Event no longer listening for
                End If
            End If
            processedlongpolling = False
            EndWaitFor = False
            ' Clears the command dataset, so only the commands built below are processed.
            CreateCmd(Nothing, True, Nothing, Nothing)
            If Not IsNothing(FileName) Then
                ' FileName is a tab-separated list. Each file becomes a Files/Import command with
                ' three parameters: the file, the TEMP folder and "True".
                Dim Filelist As String() = FileName.Split(vbTab)
                For Each tFileName As String In Filelist
                    LastCmd = CreateCmd("Main", True, "Files", "Import")
                    CreateParam(LastCmd, tFileName, 0, 0)
                    CreateParam(LastCmd, System.Environment.GetEnvironmentVariable("TEMP"), 0, 0)
                    CreateParam(LastCmd, "True", 0, 0)
                Next
            End If
            If Not IsNothing(RoutineRows) Then
                LogItMsg(3, "ProcessingData, Data Arrived: " & DataThatArrived & " for the Device:" & DeviceName)
                If RoutineRows.Length > 0 Then
                    If RoutineRows(0).Item("DataArrivedRoutine") <> Nothing Then
                        ' The routine command gets three parameters, each a name and a value
                        ' joined by ChrW(7): Location, DataArrived and DataArrivedType, taken from
                        ' the three fields of the arrival.
                        LastCmd = CreateCmd("Main", True, "Routine", RoutineRows(0).Item("DataArrivedRoutine"))
                        CreateParam(LastCmd, "Location" & ChrW(7) & DataThatArrived.Split(vbBack)(0), 0, 0)
                        CreateParam(LastCmd, "DataArrived" & ChrW(7) & DataThatArrived.Split(vbBack)(1), 0, 0)
                        CreateParam(LastCmd, "DataArrivedType" & ChrW(7) & DataThatArrived.Split(vbBack)(2), 0, 0)
                        FinalResponsCmdCreated = False
                    End If
                End If

                If Not IsNothing(EventSubscriptions) Then
                    SyncLock EventSubscriptions
                        ' Session and subsession are taken from DATAARRIVED subscriptions whose
                        ' device entry at the same list index is empty or matches this device.
                        ' When several match, the last one scanned wins.
                        For Each DevicesOn As DataRow In EventSubscriptions.Rows 'If Client Pinging Is On, add to log recording
                            For i = 0 To DevicesOn.Item("EventSubscriptions").split(vbTab).length - 1
                                If DevicesOn.Item("EventSubscriptions").split(vbTab)(i).ToUpper = "DATAARRIVED" Then
                                    SubscribedDevice = DevicesOn.Item("eventsubscriptionsdevices").split(vbTab)(i).ToLower.Replace("localhost:", My.Computer.Name & ":")
                                    If SubscribedDevice = "" Or (SubscribedDevice <> "" And SubscribedDevice.ToUpper = DeviceName.ToUpper) Then
                                        SessionID = DevicesOn.Item("eventsubscriptionsSession")
                                        SubSessionID = DevicesOn.Item("eventsubscriptionsSubSession")
                                    End If
                                End If
                            Next
                        Next
                    End SyncLock
                End If
                If RoutineRows.Length > 0 Then LogItMsg(3, "Processing Commands for Data Arrived:" & RoutineRows(0).Item("DataArrivedRoutine") & " @ " & DeviceName) Else LogItMsg(3, "Processing Commands for Data Arrived: @ " & DeviceName)
                Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString) 'Process Cmds so App Servers can start up or CMDs can be run.
                Routine = ""
                ' After processing, the routine's command rows are read in cOrder order. The first
                ' row's CmdResultMsg becomes the result handed to long polling, and a missing row
                ' or DBNull gives "".
                If RoutineRows.Length > 0 Then DataArrivedRows = vbvicCmdTable.Select("Target = 'Routine' and Cmd = '" & RoutineRows(0).Item("DataArrivedRoutine") & "'", "cOrder")
                If Not IsNothing(DataArrivedRows) Then
                    If DataArrivedRows.Length > 0 Then DataArrivedRow = DataArrivedRows(0)
                    If IsNothing(DataArrivedRow) Then
                        CmdResult = ""
                    Else
                        If IsDBNull(DataArrivedRow("CmdResultMsg")) Then
                            CmdResult = ""
                        Else
                            CmdResult = DataArrivedRow("CmdResultMsg")
                        End If
                    End If
                End If
            End If
            ' ProcessLongPolling sets this flag itself; it was reset at the top of this method.
            If processedlongpolling = False Then
                ProcessLongPolling(DataThatArrived, DeviceName, CmdResult)
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0005", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one JSON fragment for the arrival and sends it to every matching DATAARRIVED
    ''' subscriber. Each send goes through the subscriber's own MainClass, so the reply reaches that
    ''' subscriber's held HTTP context.
    ''' </summary>
    Public Sub ProcessLongPolling(DataThatArrived As String, iDeviceName As String, CMDResult As String)
        Dim SubscribedDevice As String
        Dim ThreadObj As MainClass = Nothing
        Dim i As Int16
        Dim LenCmdResult As Int16
        Dim ResponseSent As Boolean
        Dim Processed As Boolean
        Dim TimeNow As DateTime
        Try
            processedlongpolling = True
            ' A location that is exactly "localhost", followed by the separator, is also replaced
            ' with the computer name.
            DataThatArrived = DataThatArrived.Replace("localhost" & vbBack, My.Computer.Name & vbBack)
            ' The fragment holds workstation, location, the type lower-cased and the data
            ' URL-encoded. Its closing brace is added only after the command-result pairs below.
            DataThatArrived = QuoteIt("DataArrived") & ":{" & QuoteIt("workstation") & ":" & QuoteIt(My.Computer.Name) & "," &
                    QuoteIt("location") & ":" & QuoteIt(DataThatArrived.Split(vbBack)(0)) & "," &
                    QuoteIt("dataarrivedtype") & ":" & QuoteIt(LCase(DataThatArrived.Split(vbBack)(2))) & "," &
                    QuoteIt("dataarrived") & ":" & QuoteIt(System.Net.WebUtility.UrlEncode(DataThatArrived.Split(vbBack)(1)))
            'First Take CMD Result and Extract all data from each CMDResult where the separator (15) separates each result with a variable
            LenCmdResult = CMDResult.Split(ChrW(15)).Length
            ' CMDResult entries are separated by ChrW(15), and each entry is a name and a value
            ' separated by ChrW(14); entries without ChrW(14) are skipped. For "a" & ChrW(14) &
            ' "1" & ChrW(15) & "b", only the pair a:1 is added, and an empty CMDResult adds
            ' nothing.
            If LenCmdResult = 1 And CMDResult = "" Then
            Else
                For i = 0 To LenCmdResult - 1
                    Dim Result2Parse As String
                    Result2Parse = CMDResult.Split(ChrW(15))(i)
                    If Result2Parse.Split(ChrW(14)).Length > 1 Then
                        DataThatArrived += "," & QuoteIt(Result2Parse.Split(ChrW(14))(0)) & ":" & QuoteIt(Result2Parse.Split(ChrW(14))(1))
                    End If
                Next
            End If
            DataThatArrived = DataThatArrived & "}"
        Catch ex As Exception
            LogItMsg(1, "0-0113", ex)
        End Try
            Try
                If Not IsNothing(EventSubscriptions) Then
                    ' Event and device lists are tab-separated and paired by index. For events
                    ' "DATAARRIVED" Tab "X" and devices "PC1:COM3" Tab "", only device PC1:COM3
                    ' matches entry 0; an empty device entry would match every device.
                    For Each DevicesOn As DataRow In EventSubscriptions.Rows 'If Client Pinging Is On, add to log recording
                        Processed = False
                        TimeNow = Now
                        For i = 0 To DevicesOn("EventSubscriptions").split(vbTab).length - 1
                            If DevicesOn("EventSubscriptions").split(vbTab)(i).ToUpper = "DATAARRIVED" Then
                                SubscribedDevice = DevicesOn("eventsubscriptionsdevices").split(vbTab)(i).Replace("localhost:", My.Computer.Name & ":")
                                If SubscribedDevice = "" Or (SubscribedDevice <> "" And SubscribedDevice.ToUpper = iDeviceName.ToUpper) Then
                                    ThreadObj = CType(DevicesOn.Item("ThreadObj"), MainClass)
                                    LogItMsg(3, "**** Sending Response to longpolling connection:" & DataThatArrived & " on Thread:" & ThreadObj.GetHashCode)
                                    ' The subscriber's instance writes the reply, and its
                                    ' ReturnHTMLResponse swaps the ajaxcallback placeholder for
                                    ' its own callback name.
                                    ResponseSent = ThreadObj.CreateFinalResponse("<ajaxcallback>({" & DataThatArrived & "});", True, True)
                                End If
                            End If
                        Next
                    Next
                Else
                    LogItMsg(3, "No Event Subscription Event Records Exist.")
                End If
            Catch ex As Exception
                LogItMsg(1, "0-0006", ex)
            End Try
    End Sub

    ''' <summary>
    ''' This calls starts an async event call to the AppServer and uses the connection to the session the command
    ''' is running on.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SpawnAppServ()
        Try
            ' The request object is made once and reused, and every call starts another request
            ' with this instance.
            If IsNothing(AnAppServerRequest) Then
                AnAppServerRequest = New AppServerThread(Me) 'Create Object for AppServer Request Events to fire
            End If
            AnAppServerRequest.RunEventOnAppServer(Me) 'Start Making Request.
        Catch ex As Exception
            LogItMsg(1, "0-0008", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback for a subscription timeout. It answers the held request with
    ''' {"action":"timeout"} after running the pending commands.
    ''' </summary>
    Public Sub HTTPLongPollListenTimeOut(StateInfo As Object)
        Try
            CreateFinalResponse("<ajaxcallback>({" & QuoteIt("action") & ":" & QuoteIt("timeout") & "});", True, True)
        Catch ex As Exception
            LogItMsg(1, "0-0009", ex)
        End Try
    End Sub

    ''' <summary>
    ''' This call is fired from _eventtimer. when it is enabled and an interval has been reached.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Sub EventTimerCallBack(StateInfo As Object)
        Dim RepeatReqParms As String()
        Dim Tempdate As DateTime
        Dim ReqAge As System.TimeSpan
        Try
            ' Stopped first, so the timer does not tick again while this run works. It is re-armed
            ' at the end only if a repeat remains.
            DisableEventTimer()
            RepeatReqParms = RepeatRequest.Split(vbTab)
            ' A repeat older than its maximum age is cleared, which makes this run the last. For
            ' "500" Tab "3000" Tab start-time, a run more than 3000 ms after the start ends the
            ' repeat; an earlier run re-arms the timer for 500 ms.
            If RepeatReqParms.Length = 3 Then
                Tempdate = CDate(RepeatReqParms(2))
                ReqAge = Now - Tempdate
                If ReqAge.TotalMilliseconds > CDbl(RepeatReqParms(1)) Then
                    RepeatRequest = ""
                End If
            End If
            SpawnAppServ()
            Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString) 'Process Cmds so App Servers can start up or CMDs can be run.
            ' With the repeat finished and nothing returned yet, RequestViaHTTP is set so that
            ' ReturnHTMLResponse writes the deferred reply.
            If HTMLReturned = False And RepeatRequest = "" Then
                RequestViaHTTP = True 'The request has waited for the last repeat.
                ReturnHTMLResponse()
            ElseIf RepeatRequest <> "" Then
                EnableEventTimer(RepeatReqParms(0))
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0010", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Change(-1, -1) sets both due time and period to infinite, stopping the timer without
    ''' disposing it.
    ''' </summary>
    Public Sub DisableEventTimer()
        Try
            EventTimer.Change(-1, -1)
        Catch ex As Exception
            LogItMsg(1, "0-0011", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The same value serves as due time and period, so ticks repeat every Interval milliseconds
    ''' until stopped.
    ''' </summary>
    Public Sub EnableEventTimer(Interval As Int32)
        Try
            EventTimer.Change(Interval, Interval)
        Catch ex As Exception
            LogItMsg(1, "0-0012", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With KeepContext, the new request is acknowledged at once on its own context with
    ''' success:true. The previous context is then restored and the new request is processed through
    ''' ProcessHTMLRequest(Nothing), so any further reply goes to the previously held context.
    ''' Without KeepContext nothing happens.
    ''' </summary>
    Public Sub ProcessHTMLRequest(context As System.Net.HttpListenerContext, KeepContext As Boolean)
        Try
            If KeepContext Then
                Dim oldHTMLContext As System.Net.HttpListenerContext = HTMLContext
                HTTPContextRequest = context.Request
                HTMLContext = context
                CreateFinalResponse("<ajaxcallback>({" & QuoteIt("success") & ":true});", False, True, False)
                HTMLContext = oldHTMLContext
                ProcessHTMLRequest(Nothing)
            End If
        Catch ex As Exception
            RequestViaHTTP = False
            LogItMsg(1, "0-0013", ex)
            ' The error reply is built without processing commands and returned at once.
            CreateFinalResponse("<ajaxcallback>({" & QuoteIt("error") & ":" & QuoteIt(ex.Message) & "});", False, True)
        End Try
    End Sub

    ''' <summary>
    ''' This call is usually spawned by an App, usually WebBrowign but it can also be VIM., wich initial;y process all
    ''' the commands needed to run the APPclient on the server in the case of WebBrowsing, or let vim take the request
    ''' and process it until the app server it has to subscribe to for async events has a result to return.
    ''' </summary>
    ''' <param name="context">Http Request To Process</param>
    ''' <remarks></remarks>
    Public Sub ProcessHTMLRequest(context As System.Net.HttpListenerContext)

        Dim This_Key As String
        Dim This_Value As String
        Dim KeyResult As String = Nothing
        Dim RequestKind As String = Nothing
        Dim NameVal As System.Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
        Dim VarCntr As Int16
        Try
            ' RequestViaHTTP stays True until the end of this method, which enables
            ' ReturnHTMLResponse. A Nothing context reuses the request and context stored earlier.
            RequestViaHTTP = True
            If Not IsNothing(context) Then
                HTTPContextRequest = context.Request
                HTMLContext = context
            End If

            HTMLReturned = False
            FinalResponsCmdCreated = False
            EndWaitFor = False
            If Not IsNothing(HTTPContextRequest) Then
                'VICWebForm uses the scheme of: http://host:port/appname/cmd1=BAR&cmd2=bar to run commands or pass cmds/parameters.
                AppServerConnection.Product = HTTPContextRequest.RawUrl.Split("?")(0).Split("/")(1)
                CreateCmd(Nothing, True, Nothing, Nothing)
            End If

            ' Routine starts as three empty vbBack-separated fields (name, parameter, parameter)
            ' that a routine key fills.
            Routine = vbBack & vbBack
            '===============
            '======Get Commands Passed.
            '===============
            '=====Peek into request to see is an Appserver Request is being made. if so, connect to it and 
            '=====wait for a response from the appserver.
            If Not IsNothing(HTTPContextRequest) Then
                ' Each value is URL-decoded. A decoded value that still holds "&" carries further
                ' keys: its first piece stays under the original key, and each later name=value
                ' piece becomes its own entry. For cmd1 decoding to "a&cmd2=b", cmd1 gets "a" and
                ' cmd2 gets "b".
                For Each This_Key In HTTPContextRequest.QueryString
                    This_Value = System.Net.WebUtility.UrlDecode(HTTPContextRequest.QueryString.Get(This_Key))
                    If This_Value.Split("&").Length > 1 Then
                        For VarCntr = 0 To This_Value.Split("&").Length - 1
                            If VarCntr = 0 Then
                                NameVal.Add(This_Key, This_Value.Split("&")(0))
                            Else
                                NameVal.Add(This_Value.Split("&")(VarCntr).Split("=")(0), Mid(This_Value.Split("&")(VarCntr), This_Value.Split("&")(VarCntr).Split("=")(0).Length + 2))
                            End If
                        Next
                    Else
                        NameVal.Add(This_Key, This_Value)
                    End If
                Next
                ' Keys are handled in collection order, and RequestKind is the first non-Nothing
                ' result. A request whose first command key is a routine is therefore "SetData"
                ' even if plain commands follow. A key given twice comes back from
                ' NameValueCollection.Get with its values joined by commas.
                For Each This_Key In NameVal
                    If Not IsNothing(This_Key) Then
                        This_Value = NameVal.Get(This_Key)
                        KeyResult = URLtoCMDorSetting(This_Key, This_Value)
                        If RequestKind = Nothing Then RequestKind = KeyResult
                    End If
                Next
            End If
            ' Trailing empty fields are dropped. Name, vbBack, vbBack becomes just the name; name,
            ' vbBack, p, vbBack becomes name, vbBack, p; an empty name empties Routine.
            If Routine = Nothing Then Routine = vbBack & vbBack
            If Routine.Split(vbBack)(2) = "" Then
                Routine = Routine.Split(vbBack)(0) & vbBack & Routine.Split(vbBack)(1)
            End If
            If Routine.Split(vbBack)(1) = "" Then
                Routine = Routine.Split(vbBack)(0)
            End If
            If Routine.Split(vbBack)(0) = "" Then
                Routine = ""
            End If

            ' Plain commands run the Main group directly.
            If RequestKind = "Cmds" Then 'Called by VICWebForm on EveryPage_Load
                If ThreadName <> "PING" Then DefaultJSONResponse = "true"
                Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString)
            Else

                If Routine <> Nothing Or Routine <> "" Or Routine.ToUpper = "APPSTART" Or RaiseEventOnServer = True Then
                    'This was and Appstart so create a new sessionID
                    If Routine.ToUpper = "APPSTART" Then
                        ' The literal placeholder "<VICSessionID>" together with APPSTART clears
                        ' the session ids here and on the UI thread, and blanks Routine.
                        If SessionID = "<VICSessionID>" Then
                            SessionID = ""
                            SubSessionID = ""
                            ParentObj.UIThread.VICSessionID = ""
                            ParentObj.UIThread.VICSubSessionID = ""
                            SessionID = ""
                            SubSessionID = ""
                            Routine = ""
                        End If
                    End If
                    ' For a routine request, the commands from the same request run before the app
                    ' server call.
                    If RequestKind = "SetData" Then Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString)
                    SpawnAppServ()
                    ' The first command row's result picks the next group: DBNull or "VIC_Errors"
                    ' runs VIC_Errors, and anything else runs Main.
                    If vbvicCmdsDataSet.Tables(0).Rows.Count >= 1 Then
                        If IsDBNull(vbvicCmdsDataSet.Tables(0).Rows(0).Item("CMDResultMsg")) Then
                            Cmd.ProcessCmds("VIC_Errors", vbvicCmdsDataSet, Me.ToString)
                        Else
                            If vbvicCmdsDataSet.Tables(0).Rows(0).Item("CMDResultMsg") = "VIC_Errors" Then
                                Cmd.ProcessCmds("VIC_Errors", vbvicCmdsDataSet, Me.ToString)
                            Else
                                Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString)
                            End If
                        End If
                    End If
                End If
            End If


            '===========
            '===========Final Repsonse
            '===========
            'When this loop gets here, there is nothing more to do but build HTMl Page of response.
            If Not HTMLReturned And Not IsNothing(RepeatRequest) Then
                If RepeatRequest = "" Then
                    If DebugOn = True Then
                        ReturnHTMLResponse()
                    End If
                    ' Default reply when nothing else answered: success:false if a routine was
                    ' named, success:true otherwise.
                    If Not HTMLReturned Then 'This code is so html page gets returned from a call
                        If Routine <> "" Then
                            CreateFinalResponse("<ajaxcallback>({" & QuoteIt("success") & ":false});", False, True)
                        Else
                            CreateFinalResponse("<ajaxcallback>({" & QuoteIt("success") & ":true});", False, True)
                        End If
                    End If
                End If
            End If
            If Not IsNothing(RepeatRequest) Then
                ' A three-field repeat arms the event timer with its interval.
                If RepeatRequest.Split(vbTab).Length = 3 Then
                    EnableEventTimer(RepeatRequest.Split(vbTab)(0))
                End If
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0114", ex)
            CreateFinalResponse("<ajaxcallback>({" & QuoteIt("error") & ":" & QuoteIt(ex.Message) & "});", False, True)
        End Try
        Try
            Dim Session2ThreadFound() As DataRow
            ' After every request, including one that failed, ThreadInUse is cleared if it was
            ' set. This applies to the first Thread row with this thread name in the parent's
            ' DLLInstanceTable.
            Session2ThreadFound = ParentObj.DLLInstanceTable.Select("ObjectName = '" & ThreadName & "' and ObjectType = 'Thread'")
            If Session2ThreadFound.Count >= 1 Then
                If Not IsDBNull(Session2ThreadFound(0).Item("ThreadInUse")) Then
                    If Session2ThreadFound(0).Item("ThreadInUse") Then
                        Session2ThreadFound(0).BeginEdit()
                        Session2ThreadFound(0).Item("ThreadInUse") = False
                        Session2ThreadFound(0).EndEdit()
                        Session2ThreadFound(0).AcceptChanges()
                        LogItMsg(3, "\****** Released Blocking Thread (" & ThreadName & ")")
                    End If
                End If
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0106", ex)
        End Try
        RequestViaHTTP = False
    End Sub

    ''' <summary>
    ''' Adds a command row to Tables(0) and returns its identifier. A group of Nothing or "" (equal
    ''' in this VB comparison) clears all three tables and returns 0, while "FinalResponseTrue"
    ''' clears them and then adds. Any group starting with "FinalResponse" is stored as
    ''' "FinalResponse" with identifier and cOrder 0. Other commands get the last identifier by
    ''' cOrder in the same session and subsession plus one: existing 1, 2, 3 give 4, and a first
    ''' command gets 1.
    ''' </summary>
    Public Function CreateCmd(iCmdGroup As String, UnloadTarget As Boolean, iTarget As String, iCmd As String) As Integer
        Dim ExistingCmdRows() As DataRow 'gets All Cmds with the group name fed to it.
        Dim NewCmdRow As DataRow
        Dim CmdRow As DataRow
        Dim tCmdCnt As Int32 = 0

        '================
        '============>This call creates a new row take takes command information, and waits for a call to process it's
        '============>dispatch it to the correct control, any control paremeters to be added to the controls variables.
        '============>The new command is assigned the next available identifier (last identifier + 1).
        Try
            If iCmdGroup = Nothing Or iCmdGroup Like "FinalResponseTrue" Then
                Dim x As Int16 = 0
                Dim y As Int16 = 0
                y = vbvicCmdsDataSet.Tables(0).Rows.Count - 1
                If y >= 0 Then
                    For x = y To 0 Step -1
                        ' Rows are marked deleted from the end and removed for good by the
                        ' AcceptChanges below.
                        vbvicCmdsDataSet.Tables(0).Rows(x).Delete()
                    Next
                End If
                y = vbvicCmdsDataSet.Tables(1).Rows.Count - 1
                If y >= 0 Then
                    For x = y To 0 Step -1
                        vbvicCmdsDataSet.Tables(1).Rows(x).Delete()
                    Next
                End If
                y = vbvicCmdsDataSet.Tables(2).Rows.Count - 1
                If y >= 0 Then
                    For x = y To 0 Step -1
                        vbvicCmdsDataSet.Tables(2).Rows(x).Delete()
                    Next
                End If
                vbvicCmdsDataSet.AcceptChanges()
                If iCmdGroup = Nothing Then Return 0
            End If
            ' Nothing session ids are stored as "", so the Select filters compare against an empty
            ' string.
            If SessionID = Nothing Then SessionID = ""
            If SubSessionID = Nothing Then SubSessionID = ""
            If iCmdGroup Like "FinalResponse*" Then
                iCmdGroup = "FinalResponse"
                tCmdCnt = 0
            Else
                ExistingCmdRows = vbvicCmdsDataSet.Tables(0).Select("SessionID = '" & SessionID & "' and SubSessionID = '" & SubSessionID & "'", "cOrder")
                If Not IsNothing(ExistingCmdRows) Then
                    If ExistingCmdRows.Length > 0 Then
                        CmdRow = ExistingCmdRows(ExistingCmdRows.Length - 1)
                        tCmdCnt = CmdRow.Item("Identifier")
                        tCmdCnt = tCmdCnt + 1
                    Else
                        tCmdCnt = 1
                    End If
                End If
            End If
            If Not IsNothing(vbvicCmdsDataSet) Then
                NewCmdRow = vbvicCmdsDataSet.Tables(0).NewRow
                NewCmdRow("Identifier") = tCmdCnt
                NewCmdRow("SessionID") = SessionID
                NewCmdRow("SubSessionID") = SubSessionID
                NewCmdRow("cOrder") = tCmdCnt
                NewCmdRow("CmdGroup") = iCmdGroup
                NewCmdRow("CmdProcessed") = False
                NewCmdRow("Target") = iTarget
                NewCmdRow("Cmd") = iCmd
                vbvicCmdsDataSet.Tables(0).Rows.Add(NewCmdRow)
                vbvicCmdsDataSet.AcceptChanges()
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0014", ex)
        End Try
        ' Returns whatever identifier was computed, even if adding the row then failed.
        Return tCmdCnt
    End Function

    ''' <summary>
    ''' Adds a parameter to a command. pOrder continues from the highest pOrder for the same
    ''' identifier and session, starting at 1. Values equal to Nothing stay DBNull: "" for VarChar
    ''' and 0 for VarInt and VarDec, so a parameter of 0 looks the same as an absent one. Always
    ''' returns True.
    ''' </summary>
    Public Function CreateParam(iIdentifier As Integer, iVarChar As String, iVarInt As Int32, iVarDec As Decimal) As Boolean
        Dim NewParam As DataRow
        Dim ExistingParamsRows() As DataRow
        Dim ExistingParamsRow As DataRow
        Dim tParamCnt As Integer
        Try
            If SessionID = Nothing Then SessionID = ""
            If SubSessionID = Nothing Then SubSessionID = ""
            ExistingParamsRows = vbvicCmdsDataSet.Tables(1).Select("Identifier = " & iIdentifier & " and SessionID = '" & SessionID & "' and SubSessionID = '" & SubSessionID & "'", "pOrder")
            If Not IsNothing(ExistingParamsRows) Then
                If ExistingParamsRows.Length > 0 Then
                    ExistingParamsRow = ExistingParamsRows(ExistingParamsRows.Length - 1)
                    tParamCnt = ExistingParamsRow.Item("pOrder")
                    tParamCnt = tParamCnt + 1
                Else
                    tParamCnt = 1
                End If
            End If
            If Not IsNothing(vbvicCmdsDataSet) Then
                NewParam = vbvicCmdsDataSet.Tables(1).NewRow
                NewParam("Identifier") = iIdentifier
                NewParam("SessionID") = SessionID
                NewParam("SubSessionID") = SubSessionID
                NewParam("pOrder") = tParamCnt
                If iVarChar <> Nothing Then
                    NewParam("VarChar") = iVarChar
                End If
                If iVarInt <> Nothing Then
                    NewParam("VarInt") = iVarInt
                End If
                If iVarDec <> Nothing Then
                    NewParam("VarDec") = iVarDec
                End If
                vbvicCmdsDataSet.Tables(1).Rows.Add(NewParam)
                vbvicCmdsDataSet.AcceptChanges()
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0015", ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds a jump condition to a command, numbered by jOrder in the same way CreateParam numbers
    ''' parameters. Unlike those two methods, it uses SessionID and SubSessionID as they are,
    ''' without turning Nothing into "". Always returns True.
    ''' </summary>
    Public Function CreateCmdJump(iIdentifier As Integer, sOperator As String, Cond As String, JumpTo As String) As Boolean
        Dim NewJumpRow As DataRow
        Dim ExistingJumpRows() As DataRow
        Dim LastJumpRow As DataRow
        Dim tJumpCnt As Integer
        Try
            ExistingJumpRows = vbvicCmdsDataSet.Tables(2).Select("Identifier = " & iIdentifier & " and SessionID = '" & SessionID & "' and SubSessionID = '" & SubSessionID & "'", "jOrder")
            If Not IsNothing(ExistingJumpRows) Then
                If ExistingJumpRows.Length > 0 Then
                    LastJumpRow = ExistingJumpRows(ExistingJumpRows.Length - 1)
                    tJumpCnt = LastJumpRow.Item("jOrder")
                    tJumpCnt = tJumpCnt + 1
                Else
                    tJumpCnt = 1
                End If
            End If
            If Not IsNothing(vbvicCmdsDataSet) Then
                NewJumpRow = vbvicCmdsDataSet.Tables(2).NewRow
                NewJumpRow("Identifier") = iIdentifier
                NewJumpRow("SessionID") = SessionID
                NewJumpRow("SubSessionID") = SubSessionID
                NewJumpRow("jOrder") = tJumpCnt
                NewJumpRow("JumpCondOperator") = sOperator
                NewJumpRow("JumpCondition") = Cond
                NewJumpRow("JumpToCmdGroup") = JumpTo
                vbvicCmdsDataSet.Tables(2).Rows.Add(NewJumpRow)
                vbvicCmdsDataSet.AcceptChanges()
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0016", ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns startup key=value arguments into commands and settings through URLtoCMDorSetting, then
    ''' trims Routine the same way ProcessHTMLRequest does. On Error Resume Next skips any failing
    ''' statement and carries on with the next.
    ''' </summary>
    Public Sub SetAppServerConnectionVals(CmdsLineArgs() As String) 'From Search (New dataset with db connection info to use. 
        Dim CmdCnt As Int16
        'url:port/cmd=bar&cmd=foo&prod
        '0. url:port 1. cmd=bar&cmd=foo&prod 2. ""
        'cmd=bar&cmd=foo&prod 0. cmd=bar 1.cmd=foo
        'cmd=bar 0. cmd 1. bar
        On Error Resume Next
        Routine = vbBack & vbBack
        For CmdCnt = 0 To CmdsLineArgs.Length - 1
            If Not IsNothing(CmdsLineArgs(CmdCnt)) Then
                If CmdsLineArgs(CmdCnt).Contains("=") Then
                    ' The key is the text before the first "=". The value starts after it because
                    ' IndexOf is zero-based and Mid one-based: for "session=abc", IndexOf gives 7
                    ' and Mid from 9 gives "abc". Only the value is URL-decoded, and arguments
                    ' without "=" are ignored.
                    LogItMsg(3, "Startup Parameter:" & CmdsLineArgs(CmdCnt).Split("=")(0) & " = " & Mid(CmdsLineArgs(CmdCnt), CmdsLineArgs(CmdCnt).IndexOf("=") + 2))
                    URLtoCMDorSetting(CmdsLineArgs(CmdCnt).Split("=")(0), System.Net.WebUtility.UrlDecode(Mid(CmdsLineArgs(CmdCnt), CmdsLineArgs(CmdCnt).IndexOf("=") + 2)))
                End If
            End If
        Next
        If Routine.Split(vbBack)(2) = "" Then
            Routine = Routine.Split(vbBack)(0) & vbBack & Routine.Split(vbBack)(1)
        End If
        If Routine.Split(vbBack)(1) = "" Then
            Routine = Routine.Split(vbBack)(0)
        End If
        If Routine.Split(vbBack)(0) = "" Then
            Routine = ""
        End If
    End Sub

    ''' <summary>
    ''' One key of a request or a startup parameter (the grammar is in the README). A command key
    ''' (cmd1, cmd2, ...) returns "Cmds", or "SetData" when its value names a routine (it starts
    ''' with one vertical bar); a setting returns Nothing.
    ''' </summary>
    Public Function URLtoCMDorSetting(CmdStr As String, Val As String) As String
        ' Val is split on "|" up front for the keys that take several fields.
        Dim Parts() As String = Val.Split("|"c)
        Dim Rows() As DataRow
        Select Case CmdStr.ToLower
            Case "callback"
                AjaxCallBack = Val
            Case "session"
                SessionID = Val
            Case "subsession"
                SubSessionID = Val
            Case "tenant"
                TenantID = Val
            Case "appserver"
                AppServerConnection.ConnectStr = Val
            Case "repeat" 'interval|maximum age, both in milliseconds
                ' "500|3000" becomes "500" Tab "3000" Tab the current time, the three fields that
                ' EventTimerCallBack and ProcessHTMLRequest read.
                RepeatRequest = Parts(0) & vbTab & Parts(1) & vbTab & Now.ToString
            Case "debug"
                DebugOnOff(Val)
            Case "hideexe"
                ' Posted to the main form with BeginInvoke, so this returns before the form
                ' changes.
                MainFrm.BeginInvoke(New HideExeDel(AddressOf MainFrm.HideExe), Val)
            Case "hidelog"
                MainFrm.BeginInvoke(New HideLogDel(AddressOf MainFrm.HideLog), Val)
            Case "raiseeventonserver"
                RaiseEventOnServerON()
            Case "raiseeventonbrowser"
                RaiseEventOnBrowserON()
            Case "printers"
                ' Answers with the printer list as a FinalResponse JSON command and reports
                ' "Cmds".
                LastCmdIdent = CreateCmd("Main", True, "FinalResponse", "JSON")
                CreateParam(LastCmdIdent, "<ajaxcallback>({" & QuoteIt("printers") & ":" & QuoteIt(GetPrinterList()) & "});", 0, 0)
                Return "Cmds"
            Case "thread"
                If Val.ToUpper = "PING" Then
                    ' Marks this instance as the listener's pinging thread, which silences most of
                    ' its log lines in LogItMsg.
                    UIThread.HttpListener.PingingThreadHash = GetHashCode()
                    PingLastTime = Now
                End If
            Case "dataarrivedroutine" 'device|routine
                SyncLock UIThread.HttpListener.GetDataArrivedRoutinesTable
                    Dim Routines As DataTable = UIThread.HttpListener.GetDataArrivedRoutinesTable
                    ' Single quotes in the device name are doubled for the filter. The device's
                    ' old row is removed first, so each device keeps one routine; Rows.Add relies
                    ' on the column order device, routine.
                    For Each Row As DataRow In Routines.Select("Device = '" & Parts(0).Replace("'", "''") & "'")
                        Row.Delete()
                    Next
                    Routines.Rows.Add(Parts(0), Parts(1))
                    Routines.AcceptChanges()
                End SyncLock
            Case "subscribe", "unsubscribe" 'event|device|timeout in milliseconds; the request stays open until then
                ' An unnamed instance is kept alive under its hash, so it is not disposed by its
                ' first reply and can still answer later.
                If ThreadName = "" Then SetKeepThreadAlive(True, GetHashCode.ToString)
                SyncLock EventSubscriptions
                    ' This instance's earlier subscription rows are removed first, so a new
                    ' subscribe replaces the old one and an unsubscribe leaves none.
                    Rows = EventSubscriptions.Select().Where(Function(r) r("ThreadObj") Is Me).ToArray
                    For Each Row As DataRow In Rows
                        Row.Delete()
                    Next
                    If CmdStr.ToLower = "subscribe" Then
                        ' For "DATAARRIVED|PC1:COM3|30000", this stores event, device, session,
                        ' subsession and this instance. It sets RepeatRequest to Nothing so
                        ' ProcessHTMLRequest leaves the request open, and arms the one-shot
                        ' timeout at 30000 ms. Without a device part, the entry matches every
                        ' device.
                        EventSubscriptions.Rows.Add(Parts(0), If(Parts.Length > 1, Parts(1), ""), SessionID & "", SubSessionID & "", Me)
                        RepeatRequest = Nothing
                        If Parts.Length > 2 Then LongPollingTimer.Change(CInt(Parts(2)), -1)
                    Else
                        ' Unsubscribe answers with UnSubScribeResponse and stops the timeout.
                        DefaultJSONResponse = UnSubScribeResponse
                        RepeatRequest = ""
                        LongPollingTimer.Change(-1, -1)
                    End If
                    EventSubscriptions.AcceptChanges()
                End SyncLock
            Case Else
                ' The pattern matches "cmd" followed by a digit.
                If CmdStr.ToLower Like "cmd#*" Then
                    If Val.StartsWith("|") Then 'A routine: |name|parameter|parameter
                        ' "||" is appended so the join always has three fields; "|Start|x" gives
                        ' Start, vbBack, x, vbBack.
                        Routine = String.Join(vbBack, (Val.Substring(1) & "||").Split("|"c), 0, 3)
                        Return "SetData"
                    End If
                    'Target|Cmd|Param1|Param2..., in group Main or in the group before a colon: Group:Target|Cmd|...
                    Dim Group As String = "Main"
                    ' "Sales:Grid|Load|a|b" makes a Load command for target Grid in group Sales,
                    ' with parameters a and b at pOrder 1 and 2.
                    If Parts(0).Contains(":") Then
                        Group = Parts(0).Split(":"c)(0)
                        Parts(0) = Parts(0).Split(":"c)(1)
                    End If
                    LastCmdIdent = CreateCmd(Group, True, Parts(0), Parts(1))
                    For i As Integer = 2 To Parts.Length - 1
                        CreateParam(LastCmdIdent, Parts(i), 0, 0)
                    Next
                    Return "Cmds"
                ElseIf CmdStr.ToLower Like "jump#*" Then 'Operator|Condition|JumpToCmdGroup, for the command before it
                    ' Operator, condition and jump-to group are attached to LastCmdIdent.
                    CreateCmdJump(LastCmdIdent, Parts(0), Parts(1), Parts(2))
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the reply an unsubscribe will give, then handles the key as usual.
    ''' </summary>
    Public Function URLtoCMDorSetting(CmdStr As String, Val As String, iUnSubScribeResponse As String) As String
        UnSubScribeResponse = iUnSubScribeResponse
        Return URLtoCMDorSetting(CmdStr, Val)
    End Function

    Private Delegate Function FitImageToPicBoxDel(PicBox As Object, image As Object) As String
    Private Delegate Function MainFrmDel() As Int16
    Private Delegate Sub MainFrmIntDel(HW As Int16)
    Public Delegate Sub ProcessHTMLRequestDelegate(parent As Object)
    Public Delegate Sub HideExeDel(OnOff As String)
    Public Delegate Sub HideLogDel(OnOff As String)

    ''' <summary>
    ''' For each port from Mn to Mx inclusive, the parent appends a reservation for type, allowed
    ''' hosts and port to one batch file with a unique name in TEMP. The batch runs only if the file
    ''' exists. It runs elevated through "runas", which needs UseShellExecute, and is waited for and
    ''' then deleted.
    ''' </summary>
    Public Sub AddURLACLBatch(httptype As String, Mn As Integer, Mx As Integer)
        Try
            Dim batchfileName As String
            batchfileName = System.Environment.GetEnvironmentVariable("temp") & "\" & Guid.NewGuid.ToString & ".bat"
            Dim urlacl As String
            Dim MyProcess As New System.Diagnostics.Process
            'Create UrlAcl via registration to the OS
            For y = Mn To Mx
                urlacl = httptype & "://" & CommonStructures.VICStartup.HostsAllowed & ":" & y.ToString & "/"
                ParentObj.AddURLACL(urlacl, batchfileName)
            Next
            'UrlAcl is registered via the batchfile. This is required to use windows as a web server
            If IO.File.Exists(batchfileName) Then
                Dim batstartInfo As New System.Diagnostics.ProcessStartInfo(batchfileName)
                batstartInfo.Verb = "runas"
                batstartInfo.CreateNoWindow = True
                batstartInfo.WindowStyle = ProcessWindowStyle.Hidden
                batstartInfo.UseShellExecute = True
                System.Diagnostics.Process.Start(batstartInfo).WaitForExit()
                IO.File.Delete(batchfileName)
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0077", ex)
        End Try
    End Sub

    ''' <summary>
    ''' This call build the response to be returned an http request. This is response is built from the items in the vbvicCmdTable after
    ''' the request is processed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ReturnHTMLResponse() As Boolean
        ' Builds the reply from all command groups in vbvicCmdTable.
        Return ReturnHTMLResponse("", vbvicCmdTable)
    End Function

    Public Function ReturnHTMLResponse(CmdGroup As String, iCmdTable As DataTable) As Boolean
        Dim ResponseTxt As String
        Dim LogCmdRow As DataRow
        Dim LogCmdRowView As DataRowView
        Dim ResponseBytes() As Byte
        Dim ResponseObj As System.Net.HttpListenerResponse
        Dim ReturnVal As Boolean = True
        Dim vbvicCmdTableView As DataView
        Dim Reply As Boolean

        ' And binds tighter than Or, so this reads (RequestViaHTTP And Not HTMLReturned) Or
        ' NewFinalResponse. A final response from CreateFinalResponse is therefore written even
        ' after a reply was sent.
        If RequestViaHTTP = True And HTMLReturned = False Or NewFinalResponse = True Then
            'Finish Creating Object from DataRows.
            ResponseTxt = "<HTML><BODY> Hello <h2>" & My.User.Name & "</h2> is sitting at <h2>" & My.Computer.Name & "</h2>" & Now
            Try
                ResponseObj = HTMLContext.Response
                Reply = True
                'Create Response Object to be written
                If DebugOn = True Then Reply = False
                ' HTMLReturned is set before writing, so even a failed write counts as a reply.
                HTMLReturned = True
                If Reply = True Then
                    If CmdGroup = "" Then
                        ' JSON rows are read in cOrder order and the last one with a result wins.
                        ' A FinalResponse row, which has cOrder 0, is therefore overridden by any
                        ' later JSON command that answered.
                        vbvicCmdTableView = New DataView(iCmdTable, "Cmd = 'JSON'", "cOrder ASC", DataViewRowState.CurrentRows)
                    Else
                        vbvicCmdTableView = New DataView(iCmdTable, "CmdGroup = '" & CmdGroup & "' and Cmd = 'JSON'", "cOrder ASC", DataViewRowState.CurrentRows)
                    End If
                    ResponseTxt = ""
                    For Each LogCmdRowView In vbvicCmdTableView
                        If Not IsDBNull(LogCmdRowView.Item("CmdResultMsg")) Then
                            ResponseTxt = LogCmdRowView.Item("CmdResultMsg")
                        End If
                    Next
                    ResponseObj.AddHeader("content-type", "application/json")
                    If ResponseTxt = "" Then

                        ' With no result, the default success text is used; an empty
                        ' DefaultJSONResponse equals Nothing here and gives success:false.
                        If DefaultJSONResponse <> Nothing Then
                            ResponseTxt = "<ajaxcallback>({" & QuoteIt("success") & ":" & DefaultJSONResponse & "});"
                        Else
                            ResponseTxt = "<ajaxcallback>({" & QuoteIt("success") & ":false});"
                        End If
                    End If
                    ' The placeholder becomes the checked callback name or "". A missing or
                    ' invalid callback therefore leaves a bare "({...});".
                    If LCase(ResponseTxt).Contains("<ajaxcallback>") Then
                        ResponseTxt = Replace(ResponseTxt, "<ajaxcallback>", ValidCallbackName())
                    End If
                Else
                    ' Debug reply: the greeting plus a table of every command row, with text cells
                    ' HTML-encoded.
                    ResponseTxt += "<br></br>"
                    ResponseTxt += "<br></br>"

                    ResponseTxt += "Debugging On:" & DebugOn
                    ResponseTxt += "<br></br>"
                    ResponseTxt += "<h2>Commands and Results</h2>"
                    ResponseTxt += "<table class=MsoTableGrid border=1 cellspacing=0 cellpadding=0>"
                    ResponseTxt += "<td width=319 valign=top BGCOLOR='#330000'><font color='#ffffff'><p><h2>Group</h2></p></td>" &
                       "<td width=300 valign=top BGCOLOR='#330000'><font color='#ffffff'><p><h2>Target</h2></p></td>" &
                       "<td width=300 valign=top BGCOLOR='#330000'><font color='#ffffff'><p><h2>Command</h2></p></td>" &
                       "<td width=300 valign=top BGCOLOR='#330000'><font color='#ffffff'><p><h2>Cmd Result</h2></p></td>" &
                       "<td width=300 valign=top BGCOLOR='#330000'><font color='#ffffff'><p><h2>Cmd Processed</h2></p></td>"
                    For Each LogCmdRow In iCmdTable.Rows
                        ResponseTxt += "<tr>"
                        ResponseTxt += "<td width=319 valign=top><p>" & System.Net.WebUtility.HtmlEncode(LogCmdRow.Item("CmdGroup") & "") & "</p></td>" &
                                        "<td width=300 valign=top><p>" & System.Net.WebUtility.HtmlEncode(LogCmdRow.Item("Target") & "") & "</p></td>" &
                                        "</p></td><td width=300 valign=top><p>" & System.Net.WebUtility.HtmlEncode(LogCmdRow.Item("Cmd") & "") & "</p></td>" &
                                        "</p></td><td width=300 valign=top><p>" & System.Net.WebUtility.HtmlEncode(LogCmdRow.Item("CmdResultMsg") & "") & "</p></td>" &
                                        "</p></td><td width=300 valign=top><p>" & LogCmdRow.Item("CmdProcessed") & "</p></td>"
                        ResponseTxt += "</tr>"
                    Next
                    ResponseTxt += "</table>"
                    ResponseTxt += "</BODY></HTML>"
                    If LCase(ResponseTxt).Contains("<ajaxcallback>") Then
                        ResponseTxt = ResponseTxt.Replace("<ajaxcallback>", ValidCallbackName())
                    End If
                End If
                ResponseBytes = System.Text.Encoding.UTF8.GetBytes(ResponseTxt)

                If Not IsNothing(ResponseObj) Then
                    Dim Out As System.IO.Stream = ResponseObj.OutputStream
                    ' ContentLength64 is set only when the stream accepts writes. The stream is
                    ' closed either way, which ends the response.
                    If Out.CanWrite Then
                        ResponseObj.ContentLength64 = ResponseBytes.Length
                        Out.Write(ResponseBytes, 0, ResponseBytes.Length)
                    End If
                    Out.Close()
                End If
                If Reply = True Then LogItMsg(3, "Final JSON ResponseString: " & ResponseTxt)
            Catch ex As Exception
                ' These two messages mean the client connection is already gone. The call then
                ' returns False and logs at level 2.
                If ex.Message = "An operation was attempted on a nonexistent network connection" Or ex.Message = "This operation cannot be performed after the response has been submitted." Then
                    ReturnVal = False
                    LogItMsg(2, "(0-0041) The Browser Terminated The Connection before The Response Could be Returned. Response String:" & ResponseTxt)
                Else
                    LogItMsg(1, "(0-0070)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace & vbLf & "Response String:" & ResponseTxt)
                End If
                ' Unless kept alive, the instance disposes itself after replying, even after a
                ' failed write. Dispose ignores a repeat call once disposedValue is set.
                If KeepThreadAlive = False Then Dispose()
            End Try
            If KeepThreadAlive = False Then Dispose()
        End If
        ' The PING thread keeps whatever default it was given.
        If ThreadName <> "PING" Then DefaultJSONResponse = "true"
        Return ReturnVal
    End Function

    'Returns the callback name when it is a plain script identifier path (e.g. jQuery123_456 or a.b.c), otherwise an empty string.
    Private Function ValidCallbackName() As String
        If IsNothing(AjaxCallBack) Then Return ""
        If Regex.IsMatch(AjaxCallBack, "^[A-Za-z_$][A-Za-z0-9_$]*(\.[A-Za-z_$][A-Za-z0-9_$]*)*$") Then Return AjaxCallBack
        Return ""
    End Function

    'This function creates a Complete Final Response whenever Complete Response Processing is to be done
    Public Function CreateFinalResponse(ResponseTxt As String, LProcessCmds As Boolean, LReturnResponse As Boolean) As Boolean
        Return CreateFinalResponse(ResponseTxt, LProcessCmds, LReturnResponse, False)
    End Function
    ''' <summary>
    ''' Turns ResponseTxt into the reply. It adds a FinalResponse JSON command, optionally runs the
    ''' command groups, and with LReturnResponse writes the reply at once. ClearDataset empties the
    ''' tables first.
    ''' </summary>
    Public Function CreateFinalResponse(ResponseTxt As String, LProcessCmds As Boolean, LReturnResponse As Boolean, ClearDataset As Boolean) As Boolean
        Dim i As Integer
        Dim ResponseRows() As DataRow
        Dim UpdateRow As DataRow
        Dim ReturnVal As Boolean = True
        Try
            'Event Reponse HTM
            If RaiseEventOnBrowser = True Then
                ' With browser events on, the passed text is replaced by Cmd=result pairs for
                ' every command with a result, joined by commas, such as "Load=ok,Save=done". If
                ' no command has a result, the text becomes success:false.
                Dim CmdRow As DataRow
                ResponseTxt = ""
                For Each CmdRow In vbvicCmdTable.Rows
                    If Not IsDBNull(CmdRow("CmdResultMsg")) AndAlso CmdRow("CmdResultMsg") <> "" Then
                        If ResponseTxt = "" Then
                            ResponseTxt = CmdRow("Cmd") & "=" & CmdRow("CmdResultMsg")
                        Else
                            ResponseTxt = ResponseTxt & "," & CmdRow("Cmd") & "=" & CmdRow("CmdResultMsg")
                        End If
                    End If
                Next
                If ResponseTxt = "" Then 'There was an error.
                    ResponseTxt = "<ajaxcallback>({" & QuoteIt("success") & ":false});"
                End If
            End If
            If RaiseEventOnServer = False Then
                If ClearDataset Then
                    CreateCmd(Nothing, True, Nothing, Nothing)
                End If
                i = CreateCmd("Main", True, "FinalResponse", "JSON")
                'Without running the commands the text is the answer, unless a command has answered.
                If DebugOn Or (Not LProcessCmds And vbvicCmdTable.Select("Cmd = 'JSON' and CmdResultMsg is not null").Length = 0) Then  'Set GUI Object property values
                    ResponseRows = vbvicCmdTable.Select("Identifier = " & i)
                    If Not IsNothing(ResponseRows) Then
                        If ResponseRows.Length > 0 Then
                            UpdateRow = ResponseRows(0)
                            UpdateRow.BeginEdit()
                            UpdateRow("CmdResultMsg") = ResponseTxt
                            UpdateRow("CmdProcessed") = True
                            UpdateRow.EndEdit()
                            vbvicCmdsDataSet.AcceptChanges()
                        End If
                    End If
                Else
                    CreateParam(i, ResponseTxt, 0, 0)
                End If
            End If
            ' Server events force command processing even when LProcessCmds is False.
            If LProcessCmds = True Or RaiseEventOnServer Then
                If vbvicCmdsDataSet.Tables(0).Rows.Count > 0 Then
                    If Not IsDBNull(vbvicCmdsDataSet.Tables(0).Rows(0).Item("CmdResultMsg")) Then
                        LogItMsg(3, vbvicCmdsDataSet.Tables(0).Rows(0).Item("CmdResultMsg"))
                    End If
                End If
                Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString)
            End If
            If RaiseEventOnServer Then
                ' Server events finish here. The flag is cleared, the routine is set, the app
                ' server is called and Main runs again; after that, the FinalResponse row is
                ' overwritten with success:true.
                Routine = "vic_json2context"
                RaiseEventOnServer = False
                SpawnAppServ()
                Cmd.ProcessCmds("Main", vbvicCmdsDataSet, Me.ToString) 'Process Cmds so App Servers can start up or CMDs can be run.
                If ClearDataset Then CreateCmd(Nothing, True, Nothing, Nothing)
                ResponseRows = vbvicCmdTable.Select("Identifier = " & i)
                If Not IsNothing(ResponseRows) Then
                    If ResponseRows.Length > 0 Then
                        UpdateRow = ResponseRows(0)
                        UpdateRow.BeginEdit()
                        UpdateRow("CmdResultMsg") = "<ajaxcallback>({" & QuoteIt("success") & ":true});"
                        UpdateRow("CmdProcessed") = True
                        UpdateRow.EndEdit()
                        vbvicCmdsDataSet.AcceptChanges()
                    End If
                End If
            End If

            If LReturnResponse Then
                ' NewFinalResponse lets ReturnHTMLResponse write even if a reply was already sent,
                ' and it is cleared right after.
                NewFinalResponse = True
                ReturnVal = ReturnHTMLResponse()
                NewFinalResponse = False
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0042", ex)
        End Try
        Return ReturnVal
    End Function

    Public Sub LogitMsgRelay(i As Integer, t As String)
        Try
            LogItMsg(i, t)
        Catch ex As Exception
            'Keep from hanging if Logging somehow causes an app error. 
            'Currently, Images in UI thread is causing a race conditions this will keep that from keeping the thread from being terminated if a logging event occurs
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the form's thread. When called from another thread, it re-posts itself with
    ''' BeginInvoke and returns before the resize happens. Zero or negative sizes leave that
    ''' dimension unchanged. The captured image is placed 10 pixels right of the camera image, so
    ''' left 0 and width 320 put it at 330.
    ''' </summary>
    Public Sub SizeImageRelay(cw As Int16, ch As Int16, pw As Int16, ph As Int16)
        Try
            If MainModule.MainFrm.InvokeRequired Then
                MainModule.MainFrm.BeginInvoke(New SizeImageDel(AddressOf SizeImageRelay), cw, ch, pw, ph)
            Else
                If Not IsNothing(cw) And cw > 0 Then ParentObj.UIThread.CameraImage.width = cw
                If Not IsNothing(ch) And ch > 0 Then ParentObj.UIThread.CameraImage.Height = ch
                If Not IsNothing(pw) And pw > 0 Then ParentObj.UIThread.CapturedImage.width = pw
                If Not IsNothing(ph) And ph > 0 Then ParentObj.UIThread.CapturedImage.Height = ph
                ParentObj.UIThread.CapturedImage.left = ParentObj.UIThread.CameraImage.left + ParentObj.UIThread.CameraImage.width + 10
            End If
        Catch ex As Exception
            LogItMsg(1, "0-0044", ex)
        End Try
    End Sub

    ''' <summary>
    ''' "CameraImage" picks the camera box, and any other name picks the captured box. Invoke waits
    ''' until the image is shown.
    ''' </summary>
    Public Sub DisplayCameraImage(ImageToUpdate As String, FaceDisplay As System.Drawing.Image)
        Dim objCameraImage As Object
        If ImageToUpdate = "CameraImage" Then
            objCameraImage = UIThread.cameraimage
        Else
            objCameraImage = UIThread.CapturedImage
        End If
        If UIThread.InvokeRequired Then
            UIThread.invoke(New FitImageToPicBoxDel(AddressOf FitImageToPicBox), New Object() {objCameraImage, FaceDisplay})
        Else
            FitImageToPicBox(objCameraImage, FaceDisplay)
        End If
    End Sub

    ''' <summary>
    ''' Shows an image scaled down to fit the box, keeping its proportions; smaller images are
    ''' copied at full size. A 1280x720 image in a 640x480 box gives ratios 2 and 1.5, the larger
    ''' ratio is used, and the copy is 640x360. The source bitmap is disposed after copying, even
    ''' one passed in by the caller.
    ''' </summary>
    Public Function FitImageToPicBox(PicBox As Object, image As Object) As String
        Dim hRatio As Double
        Dim wRatio As Double
        Dim ratio As Double
        Dim bmp As System.Drawing.Bitmap
        Dim BMP2 As System.Drawing.Bitmap
        Dim g As System.Drawing.Graphics
        Dim ReturnStr As String = ""
        Try

            ' Switches the UI to tab index 1 before drawing.
            UIThread.ShownTabs.SelectedIndex = 1
            If IsNothing(image) Then 'Cleaing out Picture Box
                PicBox.Image = Nothing
                Return "OK"
            End If
            ' A string is treated as a file path and loaded.
            If image.GetType.ToString = "System.String" Then
                bmp = Drawing.Image.FromFile(image)
            Else
                bmp = image
            End If
            ' With a zero-sized box both ratios stay 0, and the image is copied unscaled.
            If PicBox.Width > 0 And PicBox.Height > 0 Then
                wRatio = bmp.Width / PicBox.Width
                hRatio = bmp.Height / PicBox.Height
            End If
            If wRatio > 1 Or hRatio > 1 Then
                If wRatio > hRatio Then ratio = wRatio Else ratio = hRatio
                BMP2 = New System.Drawing.Bitmap(CInt(bmp.Width / ratio), CInt(bmp.Height / ratio))
                If bmp.HorizontalResolution > 0 Then BMP2.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
                g = Drawing.Graphics.FromImage(BMP2)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(bmp, New Rectangle(0, 0, bmp.Width / ratio, bmp.Height / ratio), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
                g.Dispose()
            Else
                BMP2 = New System.Drawing.Bitmap(bmp.Width, bmp.Height)
                If bmp.HorizontalResolution > 0 Then BMP2.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
                g = Drawing.Graphics.FromImage(BMP2)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
                g.Dispose()
            End If
            bmp.Dispose()
            PicBox.Image = BMP2
            PicBox.Refresh()
        Catch ex As Exception
            LogItMsg(1, "0-0045", ex)
        End Try
        ' Returns "" after drawing and "OK" after clearing.
        Return ReturnStr
    End Function

    '===========
    '===========Get My APPID
    '===========
    Public Function GetAppID() As String
        ' Returns the assembly's GuidAttribute in braces, formatted by Guid.ToString as lower-case
        ' hyphenated hex. On failure the exception message is returned instead of an id.
        Dim retstr As String = ""
        Try
            Dim attr = DirectCast(
            My.Application.GetType().Assembly.GetCustomAttributes(
                GetType(System.Runtime.InteropServices.GuidAttribute),
                False)(0),
            System.Runtime.InteropServices.GuidAttribute
            )
            retstr = "{" & New Guid(attr.Value).ToString & "}"
        Catch ex As Exception
            LogItMsg(1, "0-0046", ex)
            retstr = ex.Message
        End Try
        Return retstr
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' On Error Resume Next lets every step run even if an earlier one fails. Kept-alive instances
    ''' only clear their command rows and stay usable; disposedValue stays False, so a later Dispose
    ''' runs again. Otherwise KillAllDLL is set on the command processor before it is disposed, and
    ''' this instance is removed from the listener's collection by its hash string.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        On Error Resume Next
        If Not Me.disposedValue Then
            If disposing Then
                ' The event timer is disposed only when the instance is not kept alive, while the
                ' long-poll timeout below is stopped in both cases.
                If Not KeepThreadAlive Then EventTimer.Dispose()
                Dim Session2ThreadFound() As DataRow
                Session2ThreadFound = ParentObj.Session2ThreadTable.Select("SessionID = '" & SessionID & "'")
                LongPollingTimer.Change(-1, -1)
                If Not IsNothing(vbvicCmdsDataSet) Then
                    vbvicCmdsDataSet.Dispose()
                End If
                If Not IsNothing(vbParamsTable) Then
                    vbParamsTable.Dispose()
                End If
                If Not IsNothing(vbvicCmdJumpTable) Then
                    vbvicCmdJumpTable.Dispose()
                End If
                If Not IsNothing(vbvicCmdTable) Then
                    vbvicCmdTable.Dispose()
                End If
                If Not KeepThreadAlive Then
                    LogItMsg(3, Me.ToString & " Disposed, Parent:" & ParentObj.ToString)
                    Cmd.KillAllDLL = True
                    Cmd.Dispose()
                    SyncLock ParentObj.HTTPThreadMainClassCollection
                        If ParentObj.GetType.ToString Like "*.HTTP" And ParentObj.HTTPThreadMainClassCollection.contains(GetHashCode.ToString) Then
                            ParentObj.HTTPThreadMainClassCollection.Remove(GetHashCode.ToString)
                        End If
                    End SyncLock
                    disposedValue = True
                    GC.Collect()
                Else
                    CreateCmd(Nothing, True, Nothing, Nothing)
                    LogItMsg(3, "Main CLass Kept Alive (Hash: " & GetHashCode() & ")")
                End If
            End If
            ' Free other state (unmanaged objects).
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
