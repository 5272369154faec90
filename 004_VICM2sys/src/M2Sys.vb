' Wraps the biometric ActiveX control AxBioPlugInActX1 in a form that the constructor shows as a
' modal dialog. Commands from the late-bound main object come in through ProcessCmd and are passed
' to the control. Results come back through the control's events. OnIdentify builds DataArrivedStr
' and raises DataArrived, and LDataArrivedEvent forwards that string to
' MainClassObj.ProcessDataArrived. ENROLLUSER stores LocalxRefStr for OnRegister to use.
' DELETEFINGERSWAIT polls FingerDeleteComplete, which OnDelete sets.
Imports System.Data
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices
Public Class M2Sys
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the latest readable outcome written by OnChange, OnIdentify and OnRegister. In the
    ''' duplicate-scan case of OnRegister it becomes the notification text.
    ''' </summary>
    Private CmdResultMsg As String
    ''' <summary>
    ''' Late-bound, so calls such as LogItMsg, ProcessDataArrived and CreateCmd are resolved only at
    ''' run time and fail with an exception if the member is absent.
    ''' </summary>
    Private MainClassObj As Object
    ''' <summary>
    ''' Set by ENROLLUSER and read later in OnRegister, so only one enrollment can be pending. A
    ''' second ENROLLUSER before OnRegister fires replaces the xref that gets registered.
    ''' </summary>
    Private LocalxRefStr As String

    Event DataArrived(ByVal sender As Object, ByVal e As EventArgs)
    Public DataArrivedStr As String
    ''' <summary>
    ''' Shared between OnDelete, which sets it, and the DELETEFINGERSWAIT polling loop, which resets
    ''' and reads it.
    ''' </summary>
    Private FingerDeleteComplete As Boolean = False

    ''' <summary>
    ''' The form hands itself to the parent's DLLObject before InitializeComponent runs. Because
    ''' ShowDialog blocks, the constructor does not return until the dialog closes.
    ''' </summary>
    Public Sub New(iMainClassObj As Object, iParent As Object)
        Try
            MainClassObj = iMainClassObj
            iParent.DLLObject = Me
            InitializeComponent()
            AddHandler Me.DataArrived, AddressOf LDataArrivedEvent
            MainClassObj.LogitMsg(3, "M2Sys DLL Loading")
            Me.ShowDialog()
        Catch ex As Exception

            ' Any exception in the constructor is reported with this message and its own text,
            ' including one thrown from InitializeComponent or ShowDialog.
            MainClassObj.LogItMsg(1, "(5-0001) Error creating Object for M2Sys.  The VIC exe must be run for M2sys Biometrics." & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the shared DataArrivedStr instead of the event arguments. RaiseEvent calls it
    ''' synchronously, so it sees the string that OnIdentify has just built.
    ''' </summary>
    Public Sub LDataArrivedEvent(Sender As Object, e As EventArgs)
        Try
            MainClassObj.ProcessDataArrived(DataArrivedStr, Nothing)
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0002", ex)
        End Try
    End Sub

    Private Sub AxBioPlugInActX1_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnChange
        Try
            ' A result of 0 is success and leaves CmdResultMsg untouched. A result that cannot
            ' convert to Short makes CShort throw, and that is logged as 5-0003.
            If CShort(AxBioPlugInActX1.result) = 0 Then
            Else
                CmdResultMsg = "Xref Change Error: " & GetLastError()
            End If
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0003", ex)
        End Try

    End Sub

    Private Sub AxBioPlugInActX1_OnConfiguration(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnConfiguration

    End Sub

    Private Sub AxBioPlugInActX1_OnDelete(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnDelete
        ' Only this handler sets the flag to True.
        FingerDeleteComplete = True
    End Sub

    Private Sub AxBioPlugInActX1_OnError(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnError

    End Sub

    Private Sub AxBioPlugInActX1_OnIdentify(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnIdentify
        Try
            Dim ScanResult As String
            ScanResult = AxBioPlugInActX1.result

            Dim ReaderSerialNo As String
            ReaderSerialNo = AxBioPlugInActX1.RegistrationNo

            ' Assigning to an Integer works as a numeric check. A serial such as "ABC", or one
            ' outside Integer range, throws and becomes "1Device", while a numeric serial stays as
            ' it is.
            Try
                Dim Temp As Integer
                Temp = ReaderSerialNo
            Catch ex As Exception
                ReaderSerialNo = "1Device"
            End Try

            ' These cases only choose the log text. Every result, including -1 and BADSCAN, is
            ' still forwarded below.
            Select Case ScanResult.ToUpper
                Case "-1"
                    MainClassObj.LogitMsg(1, "The identification failed, or was cancelled before completion")
                Case "000000000"
                    MainClassObj.LogitMsg(3, "Biometric Data Not Found For Scan At Device (S/N):" & ReaderSerialNo)
                Case "BADSCAN"
                    MainClassObj.LogitMsg(3, "Bad M2Sys Scan")
                Case "LICENSE_ERROR"
                    MainClassObj.LogitMsg(3, "License Error")
                Case Else
                    MainClassObj.LogitMsg(3, "DataArrived: " & ScanResult)
            End Select

            ' Fields are separated by the backspace character. For example, computer PC1, serial
            ' 12345 and result M100 give "PC1:12345", Back, "M100", Back, "M2SYS".
            DataArrivedStr = My.Computer.Name & ":" & ReaderSerialNo & ControlChars.Back & ScanResult & ControlChars.Back & "M2SYS"
            RaiseEvent DataArrived(Me, New EventArgs())

            ' Read after the event returns, so it reflects the control's error state once
            ' ProcessDataArrived has finished.
            CmdResultMsg = GetLastError()
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0004", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fires in answer to the IsRegistered call made by ENROLLUSER, and uses the xref that
    ''' ENROLLUSER stored in LocalxRefStr.
    ''' </summary>
    Private Sub AxBioPlugInActX1_OnRegister(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnRegister
        Try
            Dim ScanResult As String
            ScanResult = AxBioPlugInActX1.result
            Threading.Thread.Sleep(1000)

            Select Case ScanResult.ToUpper
                Case "-1"
                    CmdResultMsg = GetLastError()
                    'No record found

                Case "0"

                    CmdResultMsg = GetLastError()
                    'Member is already enrolled
                Case "DUPLICATE_FOUND"

                    ' A duplicate was found for this xref, so its print is updated rather than
                    ' registered again.
                    AxBioPlugInActX1.UpdateSinglePrint(LocalxRefStr)
                    CmdResultMsg = GetLastError()

                Case "DUPLICATE_NOTFOUND"

                    ' No duplicate exists, so a new print is registered under the stored xref.
                    AxBioPlugInActX1.RegisterSinglePrint(LocalxRefStr)
                    CmdResultMsg = GetLastError()

                Case Else
                    'Result was an actual member code
                    CmdResultMsg = "**********************  DUPLICATE SCAN.  This Scan is Already Linked to Member: " & ScanResult & "  **********************"
                    'Need to send a notification
                    Dim LCmdTable As DataSet = Nothing
                    ' The four-Nothing call is kept before the real CreateCmd. The CommandId that
                    ' the second call returns ties the parameter to that command.
                    MainClassObj.CreateCmd(Nothing, Nothing, Nothing, Nothing)
                    Dim CommandId As Short = MainClassObj.CreateCmd("Main", True, "Routine", "Notifications" & ControlChars.Back & "NotificationVIC")
                    ' Parameter name and value are joined with Chr(7).
                    MainClassObj.CreateParam(CommandId, "VICNotificationText" & Chr(7) & CmdResultMsg, Nothing, Nothing)
                    Dim LCmdsClass As New CmdsClass(MainClassObj)
                    LCmdTable = MainClassObj.vbvicCmdsDataSet
                    ' Bundles the main object's command, parameter and jump tables into a dataset,
                    ' starting from vbvicCmdsDataSet. DLLProcessCmds then runs that dataset under
                    ' "Main".
                    LCmdTable = LCmdsClass.PackageDataset(MainClassObj.vbvicCmdTable, MainClassObj.vbParamsTable, MainClassObj.vbvicCmdJumpTable, LCmdTable)
                    MainClassObj.DLLProcessCmds("Main", LCmdTable)

            End Select
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0005", ex)
        End Try
    End Sub

    Private Sub AxBioPlugInActX1_OnScan(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnScan

    End Sub

    Private Sub AxBioPlugInActX1_OnScannerStatus(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnScannerStatus

    End Sub

    Private Sub AxBioPlugInActX1_OnVerify(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxBioPlugInActX1.OnVerify

    End Sub

    ''' <summary>
    ''' Returns "OK" on success or an exception text on failure. Unknown commands,
    ''' ADDACCESSDEVICEINFO and the empty command keep the default error text set below. Parameters
    ''' are read from each row's "VarChar" column.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params() As DataRow) As String
        Dim ControlAnswered As Boolean = False
        ProcessCmd = "Error in ProcessCmd in M2Sys Class"
        ' It retries every 200 ms, for up to 10 seconds, until the ActiveX control answers without
        ' throwing, then beeps once. Every command, including an empty one, waits here first.
        Dim ProbeStart As DateTime = Now()
        ' The condition is tested before each attempt, so even a control that answers at once
        ' costs one 200 ms sleep. A control that keeps throwing gets about 50 attempts before the
        ' command runs anyway.
        Do Until ControlAnswered Or Now.Subtract(ProbeStart).TotalSeconds >= 10
            Try

                AxBioPlugInActX1.IsClientInstalled()
                ControlAnswered = True
                Beep()
            Catch ex As Exception
            End Try

            Thread.Sleep(200)
        Loop

        Select Case Cmd.ToUpper
            Case "SETSERVER"

                Try
                    ' Parameters: index 0 is the server, index 1 is the port, and index 2 is the
                    ' display print passed to Identify.
                    MainClassObj.SetKeepThreadAlive(True, "M2SysThread")
                    Thread.Sleep(1000)
                    AxBioPlugInActX1.SetServerInfo(Params(0)("VarChar"), Params(1)("VarChar"))

                    AxBioPlugInActX1.SuppressErrorMessages()
                    ' When the client is missing or not running, RemoveDevice disposes the
                    ' control. Any later command that touches it will then throw.
                    If AxBioPlugInActX1.IsClientInstalled = False Then
                        ProcessCmd = "BioPlugIn Client not Installed."
                        RemoveDevice()
                        Exit Function
                    End If

                    If AxBioPlugInActX1.IsClientRunning = False Then
                        ProcessCmd = "BioPlugIn Client not Running"
                        RemoveDevice()
                        Exit Function
                    End If

                    ' Only starts identification. Scan results arrive later through OnIdentify.
                    Call Identify(Params(2)("VarChar"))
                    ProcessCmd = "OK"
                Catch ex As System.Windows.Forms.AxHost.InvalidActiveXStateException

                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try

            Case "ENROLLUSER"

                'This approach to xrefs will work as long as we have only one reader per location
                'and that each reader will have the same finger used on it.
                Try
                    LocalxRefStr = Params(0)("VarChar")
                    ' "OK" means only that the check was issued. What happens to the enrollment is
                    ' decided in OnRegister.
                    AxBioPlugInActX1.IsRegistered(LocalxRefStr)
                    ProcessCmd = "OK"
                Catch ex As Exception
                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try

            Case "DELETEFINGERS"
                Try
                    AxBioPlugInActX1.DeletePrint(Params(0)("VarChar"))
                    ProcessCmd = "OK"
                Catch ex As Exception
                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try
            Case "DELETEFINGERSWAIT"
                Try
                    Dim StartTime As DateTime = Now()
                    ' Cleared before DeletePrint so a completion left over from an earlier delete
                    ' is not counted.
                    FingerDeleteComplete = False
                    AxBioPlugInActX1.DeletePrint(Params(0)("VarChar"))
                    ' Polls once a second for up to 60 seconds, which is about 60 checks, and
                    ' relies on OnDelete setting the flag meanwhile.
                    Do Until FingerDeleteComplete Or Now.Subtract(StartTime).TotalMilliseconds >= 60000
                        Thread.Sleep(1000)
                    Loop
                    ' Success is decided by the flag, so a delete that completes during the last
                    ' poll is still reported as done.
                    If Not FingerDeleteComplete Then
                        ProcessCmd = "Delete of Biometric data failed."
                    Else
                        ProcessCmd = "OK"
                    End If


                Catch ex As Exception
                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try
            ' Does nothing, so the caller receives the default error text.
            Case "ADDACCESSDEVICEINFO"

            Case "REFRESHCACHE"
                'Refreshes core server cache and clears cached data
                Try
                    AxBioPlugInActX1.RefreshCache()
                    ProcessCmd = "OK"
                Catch ex As Exception
                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try
            Case "CHANGEXREF"
                'Changes an xref to a new xref
                Try
                    AxBioPlugInActX1.ChangeID(Params(0)("VarChar"), Params(1)("VarChar"))
                    ProcessCmd = "OK"
                Catch ex As Exception
                    ProcessCmd = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
                End Try

            Case ""

        End Select
    End Function

    Private Sub DeleteFingersWait()

    End Sub
    ''' <summary>
    ''' Failures are logged as 5-0007 rather than returned, so callers such as SETSERVER still
    ''' report "OK".
    ''' </summary>
    Public Sub Identify(ByVal DisplayPrint As String)
        Try
            AxBioPlugInActX1.StartActiveIdentification(DisplayPrint)
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0007", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the server like SETSERVER does, but without the client checks or starting
    ''' identification.
    ''' </summary>
    Public Function SetServerInfo(ByVal MatchingServer As String, ByVal MatchingServerPort As Integer) As String
        Try
            AxBioPlugInActX1.SetServerInfo(MatchingServer, MatchingServerPort)
            SetServerInfo = "OK"
        Catch ex As Exception
            SetServerInfo = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
        End Try
    End Function

    ''' <summary>
    ''' Detaches the same handler that the constructor attached.
    ''' </summary>
    Private Sub M2Sys_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            RemoveHandler Me.DataArrived, AddressOf LDataArrivedEvent
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0008", ex)
        End Try
    End Sub

    Private Sub M2Sys_FormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            ' Every close request through this handler is cancelled, and the form is minimized
            ' instead.
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "5-0009", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Translates the control's numeric code into text. Code 0 gives an empty string, and an
    ''' unlisted code such as 120 gives "Unknown Error #: 120".
    ''' </summary>
    Public Function GetLastError() As String
        'Returns last error in human-readable text

        Try
            Dim resultErr As String = ""
            ' Assigning to Short throws if the code does not fit, and the catch below then returns
            ' the exception text instead.
            Dim ErrorNo As Short = AxBioPlugInActX1.GetLastError
            Select Case ErrorNo
                Case 0
                Case 101
                    resultErr = "Invalid server name. Please check device"
                Case 102
                    resultErr = "Server connection failed. Make sure server is running."
                Case 103
                    resultErr = "Data transmission error."
                Case 104
                    resultErr = "Timeout waiting for core server"
                Case 105
                    resultErr = "Server not running or server was not started first."
                Case 106
                    resultErr = "Fingerprint Scanner Not Found"
                Case 107
                    resultErr = "Can't update a non-existant record"
                Case 108
                    resultErr = "Duplicate record exist for this person"
                Case 109
                    resultErr = "Database is unavailable"
                Case 110
                    resultErr = "A person is already in the system with the requested ID!"
                Case 111
                    resultErr = "Fingerprint is already registered in the system!"
                Case 112
                    resultErr = "Your server has exceeded the licensed record limit. Please contact your administrator!"
                Case 113
                    resultErr = "No record found for this person"
                Case 114
                    resultErr = "Change Failed!. New ID already exist."
                Case 115
                    resultErr = "License code is not valid"
                Case -1
                    resultErr = "-1 error - OnRegister"
                Case Else
                    resultErr = "Unknown Error #: " & ErrorNo
            End Select
            GetLastError = resultErr
        Catch ex As Exception
            GetLastError = ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
        End Try
    End Function

    Public Sub Dispose()
        Try
            ' Any exception from teardown is swallowed, so Dispose never reports a failure.
            KillM2sys()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RemoveDevice()
        If IsNothing(AxBioPlugInActX1) = False Then
            ' Lets each of the three teardown calls run even if an earlier one throws.
            On Error Resume Next
            AxBioPlugInActX1.StopActiveIdentification()
            AxBioPlugInActX1.CancelRegistrationRequest()
            AxBioPlugInActX1.Dispose()
        End If
    End Sub
    Private Sub KillM2sys()
        ' Each step runs even if an earlier one fails.
        On Error Resume Next
        RemoveDevice()
        RemoveHandler Me.DataArrived, AddressOf LDataArrivedEvent
        Me.WindowState = FormWindowState.Normal
        Me.DialogResult = DialogResult.Cancel

        ' Setting DialogResult and calling Close ask the modal form to close, which ends the
        ' ShowDialog call in the constructor unless FormClosing cancels it.
        Me.Close()
    End Sub
End Class
