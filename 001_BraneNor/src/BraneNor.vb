' Wraps a device from IPADLib behind one string-command entry point, ProcessCmd, which a parent
' object calls with a command name and an array of parameter rows. Most device calls finish later
' through library events. The handlers here turn each event's status and payload into a text
' reply, stored in EventResult or, for state changes, in DeviceState. After issuing a command,
' ProcessCmd either returns at once or polls those two fields through WaitForCmdResult until a
' reply appears or the wait runs out. OPEN must run first because it subscribes the handlers and
' connects; Dispose unsubscribes them and closes the device.
Imports IPADLib

Public Class BraneNor
    Implements IDisposable
    ''' <summary>
    ''' Device handle shared by every command. Its events feed the handlers below once OPEN has
    ''' subscribed them.
    ''' </summary>
    Friend ipad As New IPADLib.IPAD
    ''' <summary>
    ''' Late-bound parent. It is only ever called as LogItMsg(level, text): level 1 in catch blocks
    ''' and level 3 on creation.
    ''' </summary>
    Friend MainClassObj As Object
    ''' <summary>
    ''' Used to locate the device for Connect and to read the serial number of the first USB device.
    ''' </summary>
    Dim ipadManager As New DeviceManager
    ''' <summary>
    ''' Source of the attach and remove notifications, which write straight into EventResult.
    ''' </summary>
    Dim iPadMonitor As New DeviceMonitor
    Dim iPadMsg As New IPADLib.IPAD.MsgData

    ''' <summary>
    ''' Reply slot written by every completion handler and polled by WaitForCmdResult. Nothing means
    ''' no reply yet.
    ''' </summary>
    Dim EventResult As String = Nothing
    ''' <summary>
    ''' Reply slot written only by the state-changed handler. It is polled instead of EventResult
    ''' when a command waits for a state change.
    ''' </summary>
    Dim DeviceState As String = Nothing
    ''' <summary>
    ''' Set once the handlers are subscribed, so that a repeated OPEN does not subscribe them a
    ''' second time and get each event twice.
    ''' </summary>
    Dim Initiated As Boolean

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' NOTE: Leave out the finalizer altogether if this class doesn't
    ' contain unmanaged resources, so code is simpler to read.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' With On Error Resume Next, a failure in one removal or in Close does not stop the
        ' remaining steps.
        On Error Resume Next
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler ipad.CardRequestCompleteEvent, AddressOf ipad_GetMSRCompleteEvent
                RemoveHandler ipad.PINRequestCompleteEvent, AddressOf ipad_GetPINCompleteEvent
                RemoveHandler ipad.GetKeyCompleteEvent, AddressOf ipad_GetKeyCompleteEvent
                RemoveHandler ipad.DisplayCompleteEvent, AddressOf ipad_DisplayCompleteEvent
                RemoveHandler ipad.StateChangedEvent, AddressOf ipad_StateChangedEvent
                RemoveHandler ipad.SignatureCaptureCompleteEvent, AddressOf ipad_SignatureCaptureCompleteEvent
                RemoveHandler ipad.DataBlockRcvdEvent, AddressOf ipad_DataBlockRcvdEvent
                RemoveHandler ipad.PowerUpICCCompleteEvent, AddressOf ipad_PowerUpICCCompleteEvent
                RemoveHandler ipad.SetGetICCAPDUCompleteEvent, AddressOf ipad_SetGetICCAPDUCompleteEvent
                RemoveHandler ipad.UpdateDeviceCompleteEvent, AddressOf ipad_UpdateDeviceCompleteEvent
                RemoveHandler ipad.DataRequestCompleteEvent, AddressOf ipad_DataRequestCompleteEvent
                RemoveHandler iPadMonitor.DeviceAttachedEvent, AddressOf iPadMonitor_DeviceAttached
                RemoveHandler iPadMonitor.DeviceRemovedEvent, AddressOf iPadMonitor_DeviceRemoved
                ipad.Close()
            End If
        End If

        ' The flag is set whether or not disposing is true, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region



    Public Sub New(iParentObj As Object)
        Try
            MainClassObj = iParentObj
            ' The parent must expose LogItMsg. Late binding resolves the call at run time, and the
            ' mixed casing of LogitMsg does not matter because Visual Basic names are
            ' case-insensitive.
            MainClassObj.LogitMsg(3, "New MagTek Class Created")
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "(11-0001)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the card-request reply. On full success it is the operation status byte, a tab, then
    ''' "&amp;"-joined key=value pairs. Otherwise it is just the operation status and card status
    ''' bytes separated by a tab.
    ''' </summary>
    Public Sub ipad_GetMSRCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.CardRequestCompleteEventArgs)
        Try
            If (e.OpStatus = IPADLib.IPADStatus.Success) And (e.CardStatus = IPADLib.CardStatus.Success) Then
                ' Binary fields such as the encrypted tracks and KSN are hex-encoded through
                ' MakeHex. Plain tracks are decoded as ASCII. Each value is trimmed, which also
                ' removes the trailing space added by the two Convert helpers.
                EventResult = CByte(e.OpStatus) & vbTab & "&CardStatus=" & Trim(ConvertCardStatusToString(e.card.CardStatus)) & "&CardType=" & Trim(ConvertCardTypeToString(e.card.CardType)) & "&EncMP=" & Trim(MakeHex(e.card.EncMP)) & "&EncMPStatus=" & Trim(e.card.EncMPStatus) & "&EncTrack1=" & Trim(MakeHex(e.card.EncTrack1)) & "&EncTrack1Status=" & Trim(e.card.EncTrack1Status) & "&EncTrack2=" & Trim(MakeHex(e.card.EncTrack2)) & "&EncTrack2Status=" & Trim(e.card.EncTrack2Status) & "&EncTrack3=" & Trim(MakeHex(e.card.EncTrack3)) & "&EncTrack3Status=" & e.card.EncTrack3Status & "&KSN=" & Trim(MakeHex(e.card.KSN)) & "&KSNStatus=" & Trim(e.card.KSNStatus) & "&MPStatus=" & Trim(MakeHex(e.card.MPSts)) & "&OpStatus=" & Trim(CByte(e.card.OpStatus)) & "&Track1=" & Trim(System.Text.Encoding.ASCII.GetString(e.card.Track1)) & "&Track1Status=" & Trim(e.card.Track1Status) & "&Track2=" & Trim(System.Text.Encoding.ASCII.GetString(e.card.Track2)) & "&Track2Status=" & Trim(e.card.Track2Status) & "&Track3=" & Trim(System.Text.Encoding.ASCII.GetString(e.card.Track3)) & "&Track3Status=" & Trim(e.card.Track3Status)
            Else
                EventResult = CByte(e.OpStatus) & vbTab & CByte(e.CardStatus)
            End If
        Catch ex As Exception
            ' An exception text is placed in EventResult, so a waiting caller receives it as the
            ' reply instead of timing out.
            EventResult = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
        End Try
    End Sub

    ''' <summary>
    ''' Returns the enum member name followed by a space, or the numeric value followed by a space
    ''' when the value has no named member. Callers trim the space away.
    ''' </summary>
    Private Function ConvertCardStatusToString(ByVal status As CardStatus) As String
        Try
            If System.Enum.GetName(GetType(CardStatus), status) IsNot Nothing Then
                Return String.Format("{0:s} ", System.Enum.GetName(GetType(CardStatus), status))
            Else
                Return String.Format("{0:d} ", status)
            End If
        Catch ex As Exception
            Return (ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Same scheme as the card-status helper, applied to the card-type enum.
    ''' </summary>
    Private Function ConvertCardTypeToString(ByVal type As CardType) As String
        Try
            If System.Enum.GetName(GetType(CardType), type) IsNot Nothing Then
                Return String.Format("{0:s} ", System.Enum.GetName(GetType(CardType), type))
            Else
                Return String.Format("{0:d} ", type)
            End If
        Catch ex As Exception
            Return (ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Polls the reply slot every 100 ms. TimeOut is given in seconds and gets 5 seconds of slack:
    ''' 30 becomes 30*10+50 = 350 ticks, about 35 s, and 0 becomes 50 ticks, about 5 s. Returns
    ''' "TimeOut" when no reply arrives in time.
    ''' </summary>
    Public Function WaitForCmdResult(WaitForStateChangedEvent As Boolean, TimeOut As Int16) As String
        Try
            Dim Ticks As Int16 = 0

            TimeOut = TimeOut * 10 + 50
            If WaitForStateChangedEvent Then
                ' A String compared with "=" treats Nothing and "" as equal, so an empty-string
                ' reply also keeps the loop waiting.
                Do While DeviceState = Nothing And Ticks < TimeOut
                    Threading.Thread.Sleep(100)
                    Ticks += 1
                    ' Writes the running tick count to the console on every pass.
                    Console.Write(Ticks)
                Loop
                ' Ticks reaches TimeOut only when the loop ended by running out rather than by a
                ' reply arriving.
                If Ticks = TimeOut Then
                    WaitForCmdResult = "TimeOut"
                Else
                    WaitForCmdResult = DeviceState
                End If
            Else
                Do While EventResult = Nothing And Ticks < TimeOut
                    Threading.Thread.Sleep(100)
                    Ticks += 1
                    Console.Write(Ticks)
                Loop
                If Ticks = TimeOut Then
                    WaitForCmdResult = "TimeOut"
                Else
                    WaitForCmdResult = EventResult
                End If
            End If
            ' Both slots are cleared after every wait, so the next command cannot pick up this
            ' reply again.
            DeviceState = Nothing
            EventResult = Nothing
        Catch ex As Exception
            WaitForCmdResult = (ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
        End Try
    End Function

    Public Sub iPadMonitor_DeviceRemoved(ByVal Sender As Object, ByVal e As IPADLib.DeviceMonitorEventArgs)
        ' An attach or remove notification fills EventResult like any completion does, so it ends
        ' whatever wait is pending at that moment.
        EventResult = "Device Removed"
    End Sub

    Public Sub iPadMonitor_DeviceAttached(ByVal Sender As Object, ByVal e As IPADLib.DeviceMonitorEventArgs)
        EventResult = "Device attached"
    End Sub

    Public Sub ipad_DataBlockRcvdEvent(ByVal Sender As Object, ByVal e As IPADLib.DataBlockCompleteEventArgs)
        ' Completion handlers such as this one report only the numeric operation status, as a
        ' string, for example "0".
        EventResult = CByte(e.OpStatus)
    End Sub

    Public Sub ipad_PowerUpICCCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.PowerUpICCCompleteEventArgs)
        EventResult = CByte(e.OpStatus)
    End Sub

    Public Sub ipad_SetGetICCAPDUCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.SendGetICCAPDUCompleteEventArgs)
        EventResult = CByte(e.OpStatus)
    End Sub

    Public Sub ipad_UpdateDeviceCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.UpdateDeviceCompleteEventArgs)
        EventResult = CByte(e.OpStatus)
    End Sub

    ''' <summary>
    ''' The reply is "status&lt;tab&gt;KSN hex&lt;tab&gt;data hex", with an empty field where the
    ''' event carries no bytes.
    ''' </summary>
    Sub ipad_DataRequestCompleteEvent(ByVal sender As Object, ByVal e As IPADLib.DataRequestCompleteEventArgs)
        Try
            Dim KSN, EData As String
            If Not (IsNothing(e.KSN)) Then
                KSN = Trim(MakeHex(e.KSN))
            Else
                KSN = ""
            End If
            If Not (IsNothing(e.EData)) Then
                EData = Trim(MakeHex(e.EData))
            Else
                EData = ""
            End If

            ' If anything above throws, the empty catch leaves EventResult unset, so a waiting
            ' caller sees "TimeOut" instead.
            EventResult = CByte(e.OpStatus) & vbTab & KSN & vbTab & EData
        Catch ex As Exception

        End Try
    End Sub

    Sub ipad_SignatureCaptureCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.SignatureCaptureCompleteEventArgs)
        EventResult = CByte(e.OpStatus)
    End Sub

    Public Sub ipad_GetPINCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.PINRequestCompleteEventArgs)
        ' The reply is the status byte plus a trailing tab with nothing after it.
        EventResult = CByte(e.OpStatus) & vbTab
    End Sub

    Public Sub ipad_GetKeyCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.GetKeyCompleteEventArgs)
        ' The reply is the key value converted to a byte rather than an operation status.
        If Not IsNothing(e.Key) Then
            EventResult = CByte(e.Key)
        Else
            EventResult = "No Value for ipad_GetKeyCompleteEvent Key"
        End If
    End Sub

    Public Sub ipad_DisplayCompleteEvent(ByVal Sender As Object, ByVal e As IPADLib.DisplayCompleteEventArgs)

        EventResult = CByte(e.OpStatus)

    End Sub

    ''' <summary>
    ''' This is the only handler that writes DeviceState, and it is what a wait with
    ''' WaitForStateChangedEvent = True watches.
    ''' </summary>
    Public Sub ipad_StateChangedEvent(ByVal Sender As Object, ByVal e As IPADLib.DeviceStateChangeEventArgs)

        If Not IsNothing(e.NewState) Then
            DeviceState = CByte(e.NewState)
        Else
            ' A missing state is reported through EventResult, which a state wait does not watch.
            EventResult = "No Value for ipad_StateChangedEvent NewState"
        End If
    End Sub

    ''' <summary>
    ''' Runs one device command. Parameters are read in row order from column "VarChar", or from
    ''' "VarBlob"/"Varblob" for byte payloads, and numbers are converted with CInt. IsLibCmd marks
    ''' commands that finish inline. IsSyncronus selects a wait on DeviceState instead of
    ''' EventResult. TimeOut stays 0 unless the command's first parameter supplies it.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params As DataRow()) As String
        Dim TimeOut As Int16
        Dim IsSyncronus As Boolean = False
        Dim Result As String = Nothing
        Dim IsLibCmd As Boolean = False

        ' Clears replies from events that arrived after an earlier wait had ended. Otherwise the
        ' next wait would return that stale reply at once.
        DeviceState = Nothing
        EventResult = Nothing
        ' Command names are matched case-insensitively.
        Select Case Cmd.ToUpper
            Case "OPEN"
                Try
                    ' Subscription happens here rather than in New, so events are only handled
                    ' after the first OPEN.
                    If Not Initiated Then
                        AddHandler ipad.CardRequestCompleteEvent, AddressOf ipad_GetMSRCompleteEvent
                        AddHandler ipad.PINRequestCompleteEvent, AddressOf ipad_GetPINCompleteEvent
                        AddHandler ipad.GetKeyCompleteEvent, AddressOf ipad_GetKeyCompleteEvent
                        AddHandler ipad.DisplayCompleteEvent, AddressOf ipad_DisplayCompleteEvent
                        AddHandler ipad.StateChangedEvent, AddressOf ipad_StateChangedEvent
                        AddHandler ipad.SignatureCaptureCompleteEvent, AddressOf ipad_SignatureCaptureCompleteEvent
                        AddHandler ipad.DataBlockRcvdEvent, AddressOf ipad_DataBlockRcvdEvent
                        AddHandler ipad.PowerUpICCCompleteEvent, AddressOf ipad_PowerUpICCCompleteEvent
                        AddHandler ipad.SetGetICCAPDUCompleteEvent, AddressOf ipad_SetGetICCAPDUCompleteEvent
                        AddHandler ipad.UpdateDeviceCompleteEvent, AddressOf ipad_UpdateDeviceCompleteEvent
                        AddHandler ipad.DataRequestCompleteEvent, AddressOf ipad_DataRequestCompleteEvent
                        AddHandler iPadMonitor.DeviceAttachedEvent, AddressOf iPadMonitor_DeviceAttached
                        AddHandler iPadMonitor.DeviceRemovedEvent, AddressOf iPadMonitor_DeviceRemoved
                        Initiated = True
                    End If
                    IsLibCmd = True
                    ' Connects to whichever device the manager finds.
                    ipad.Connect(ipadManager.FindIPAD)
                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "(11-0002)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.ToString
                End Try
            Case "CLOSE"
                Try
                    IsLibCmd = True
                    ipad.Close()
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0003)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try

            Case "ISLIBREADY"
            Case "SN"
                Try
                    IsLibCmd = True
                    ' Reads the serial number from the first listed USB device only.
                    Result = ipadManager.USBDevices(0).Serial

                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "(11-0004)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    ' Result is still Nothing at this point, so the text ends after "; ".
                    Result = "Command SN: " & ex.Message & "; " & Result
                End Try
            Case "VERSION"
                Try
                    ' VERSION and GETDEVICECONFIG do not set IsLibCmd. They return directly
                    ' because Result is non-empty.
                    Result = ipad.Version
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0005)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try

            Case "GETIPADINFO", "GETDEVICECONNECTIONSTATUS", "GETCARDSWIPESTATUS", "GETCARDDATASTATUS", "GETSESSIONSTATE", "REQUESTDEVICESTATUS", "GETIPADINFOSTR", "REQUESTUSERDATAENTRYSTR"
            Case "GETDEVICESTATE"
                Try
                    ' The reply comes as a state change, so the wait below watches DeviceState.
                    IsSyncronus = True
                    ipad.GetStatus()
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0006)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "GETDEVICECONFIG"
                Try
                    Result = Hex(ipad.GetUserConfig)
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0007)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try

            Case "DISPLAY"
                Try
                    IsLibCmd = False
                    ' The first parameter serves both as the device's own timeout argument and as
                    ' the base for the wait in WaitForCmdResult.
                    TimeOut = CInt(Params(0).Item("VarChar"))
                    ipad.Display(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0008)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "CANCELOPERATION"
                Try
                    IsLibCmd = True
                    ipad.CancelOperation()
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0009)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "SENDPAN" 'no event generated WIll crash iParent. Limit the command access
                Try
                    IsLibCmd = True
                    ipad.SendPAN(CStr(Params(0).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0010)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "SENDAMOUNT" 'no event generated WIll crash iParent. Limit the command access
                ' A negative amount is sent as its absolute value with a flag: "-12.50" gives
                ' Negative = 1 and sAmt = "12.5".
                Dim sAmt As String = CStr(Params(0).Item("VarChar"))  ''Amount - abs(value) if negative number
                Dim Negative As Int16
                If sAmt < 0 Then
                    Negative = 1
                    sAmt = Math.Abs(CDbl(sAmt))
                Else
                    Negative = 0
                End If
                Try
                    IsLibCmd = True
                    ipad.SendAmount(Negative, sAmt)
                Catch ex As IPADLib.IPADException
                    Result = ex.Message
                End Try

            Case "ENDSESSION"
                Try
                    ' Ending the session is also confirmed through a state change, not a
                    ' completion event.
                    IsSyncronus = True
                    ipad.EndSession()
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0011)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "REQUESTSIGSTR"
                Try
                    ' Commands without IsLibCmd and without an error fall through to the event
                    ' wait with TimeOut = 0, which is about 5 seconds.
                    ipad.RequestSig(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0012)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "SENDBITMAP"
                Try
                    ipad.SendBitmap(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), Params(2).Item("VarBlob"))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0013)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "SENDMULTIDATA"
                Try
                    ipad.SendMultiData(CInt(Params(0).Item("VarChar")), Params(1).Item("Varblob"))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0014)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "SELECTCREDITDEBIT"
                Try
                    ipad.SelectCreditDebit(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0015)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "GETRESPONSE"
                Try
                    ipad.GetResponse(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")), CInt(Params(3).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0016)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "REQUESTPINSTR"

                Try
                    ipad.RequestPIN(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")), CInt(Params(3).Item("VarChar")), CInt(Params(4).Item("VarChar")), CInt(Params(5).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0017)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "REQUESTCARD"
                Try
                    IsLibCmd = False
                    TimeOut = CInt(Params(0).Item("VarChar"))
                    ipad.RequestCard(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0018)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "REQUESTMANUALCARDDATA"
                Try
                    IsLibCmd = False
                    TimeOut = CInt(Params(0).Item("VarChar"))
                    ' With exactly two rows, the two-argument overload is called. Any other count
                    ' passes a third value.
                    If Params.Count = 2 Then
                        ipad.RequestManualCardData(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")))
                    Else
                        ipad.RequestManualCardData(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")))
                    End If
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0019)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "REQUESTDATAENTRY"
                Try
                    IsLibCmd = False
                    TimeOut = CInt(Params(0).Item("VarChar"))
                    ipad.RequestDataEntry(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")), CInt(Params(2).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0020)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case "CONFIRMAMOUNT"
                Try
                    IsLibCmd = False
                    TimeOut = CInt(Params(0).Item("VarChar"))
                    ipad.ConfirmAmount(CInt(Params(0).Item("VarChar")), CInt(Params(1).Item("VarChar")))
                Catch ex As IPADLib.IPADException
                    MainClassObj.LogItMsg(1, "(11-0021)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
                    Result = ex.Message
                End Try
            Case Else
                ' Shows a blocking message box. Result stays Nothing, so the call then goes on to
                ' the event wait below.
                MsgBox(Cmd.ToUpper & " Not found in MagTec iPAD DLL case statement")
        End Select
        ' Commands that finish inline, and any command that already has a result or error text,
        ' return without waiting.
        If IsLibCmd Or Not Result = Nothing Then
            If Result = "" Then
                ' An empty or missing result from an inline command becomes "0".
                Result = 0
            End If
        Else
            ' All other commands block here until their event fills the matching slot or the
            ' scaled timeout passes.
            Result = WaitForCmdResult(IsSyncronus, TimeOut)
        End If
        IsSyncronus = False
        ProcessCmd = Result

    End Function

    ''' <summary>
    ''' Returns two uppercase hex digits per byte, so {&amp;H0A, &amp;HFF} gives "0AFF". Nothing or
    ''' an error gives "".
    ''' </summary>
    Private Function MakeHex(ByVal b() As Byte) As String
        Try
            If b Is Nothing Then
                Return ""
            End If
            Dim hex As String = ""
            For i As Integer = 0 To b.Length - 1
                hex += b(i).ToString("X2") 'add each byte to the hex string
            Next i

            Return hex

        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
