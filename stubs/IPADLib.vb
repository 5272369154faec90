' Stand-in for the PIN pad library (IPADLib): the pad is the folder named by VIC_DEVICE_DIR. What the
' customer does is read from ipad.txt there (name=value lines, see the README); what reaches the pad
' is written, one line per call, to ipad-display.txt. Requests answer through their events, as the
' pad does, on a thread of their own.
Imports System.IO
Imports System.Threading

Namespace Global.IPADLib
    Public Enum IPADStatus As Byte
        Success = 0
        Timeout = 1
        Cancelled = 2
    End Enum

    Public Enum CardStatus As Byte
        Success = 0
        NoData = 1
    End Enum

    Public Enum CardType As Byte
        Other = 0
        Financial = 1
        Manual = 2
    End Enum

    Public Class IPADException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>
    ''' The pad's folder and its two files.
    ''' </summary>
    Friend Module PadFiles
        Private ReadOnly FileLock As New Object

        Friend Function Folder() As String
            Return Environment.GetEnvironmentVariable("VIC_DEVICE_DIR")
        End Function

        ''' <summary>
        ''' A setting of the pad (serial, version, config, ksn): the value of its line, kept in the file.
        ''' </summary>
        Friend Function Setting(Name As String, Unset As String) As String
            SyncLock FileLock
                Dim FileName As String = Path.Combine(Folder, "ipad.txt")
                If File.Exists(FileName) Then
                    For Each Line As String In File.ReadAllLines(FileName)
                        If Line.StartsWith(Name & "=", StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(Name.Length + 1)
                    Next
                End If
                Return Unset
            End SyncLock
        End Function

        ''' <summary>
        ''' What the customer did (swipe, pin, key, entry, manual, sign): the value of the first such
        ''' line, which is taken out of the file, or Nothing when nobody did it.
        ''' </summary>
        Friend Function TakeAction(Name As String) As String
            SyncLock FileLock
                Dim FileName As String = Path.Combine(Folder, "ipad.txt")
                If Not File.Exists(FileName) Then Return Nothing
                Dim Lines As New List(Of String)(File.ReadAllLines(FileName))
                For i As Integer = 0 To Lines.Count - 1
                    If Lines(i).StartsWith(Name & "=", StringComparison.OrdinalIgnoreCase) Then
                        Dim Value As String = Lines(i).Substring(Name.Length + 1)
                        Lines.RemoveAt(i)
                        File.WriteAllLines(FileName, Lines)
                        Return Value
                    End If
                Next
                Return Nothing
            End SyncLock
        End Function

        Friend Sub Show(Line As String)
            SyncLock FileLock
                File.AppendAllText(Path.Combine(Folder, "ipad-display.txt"), Line & Environment.NewLine)
            End SyncLock
        End Sub
    End Module

    Public Class IPADDevice
        Public Serial As String
    End Class

    Public Class DeviceManager
        ''' <summary>
        ''' The pads attached: the one of VIC_DEVICE_DIR when it is set, else none.
        ''' </summary>
        Public ReadOnly Property USBDevices As List(Of IPADDevice)
            Get
                Dim Found As New List(Of IPADDevice)
                If Not String.IsNullOrEmpty(Folder) AndAlso Directory.Exists(Folder) Then Found.Add(New IPADDevice With {.Serial = Setting("serial", "STANDIN")})
                Return Found
            End Get
        End Property

        Public Function FindIPAD() As IPADDevice
            Return USBDevices.FirstOrDefault
        End Function
    End Class

    Public Class DeviceMonitorEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' The stand-in pad stays attached while the program runs, so neither event is raised.
    ''' </summary>
    Public Class DeviceMonitor
        Public Event DeviceAttachedEvent(Sender As Object, e As DeviceMonitorEventArgs)
        Public Event DeviceRemovedEvent(Sender As Object, e As DeviceMonitorEventArgs)
    End Class

    Public Class CardData
        Public CardStatus As CardStatus
        Public CardType As CardType
        Public OpStatus As IPADStatus
        Public EncMP As Byte() = {}
        Public EncMPStatus As Byte = 1
        Public MPSts As Byte() = {}
        Public KSN As Byte() = {}
        Public KSNStatus As Byte = 1
        Public Track1 As Byte() = {}
        Public Track1Status As Byte = 1
        Public Track2 As Byte() = {}
        Public Track2Status As Byte = 1
        Public Track3 As Byte() = {}
        Public Track3Status As Byte = 1
        Public EncTrack1 As Byte() = {}
        Public EncTrack1Status As Byte = 1
        Public EncTrack2 As Byte() = {}
        Public EncTrack2Status As Byte = 1
        Public EncTrack3 As Byte() = {}
        Public EncTrack3Status As Byte = 1
    End Class

    Public Class OpStatusEventArgs
        Inherits EventArgs
        Public OpStatus As IPADStatus
    End Class

    Public Class CardRequestCompleteEventArgs
        Inherits OpStatusEventArgs
        Public CardStatus As CardStatus
        Public card As CardData
    End Class

    Public Class PINRequestCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class DisplayCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class SignatureCaptureCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class DataBlockCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class PowerUpICCCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class SendGetICCAPDUCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class UpdateDeviceCompleteEventArgs
        Inherits OpStatusEventArgs
    End Class

    Public Class DataRequestCompleteEventArgs
        Inherits OpStatusEventArgs
        Public KSN As Byte()
        Public EData As Byte()
    End Class

    Public Class GetKeyCompleteEventArgs
        Inherits OpStatusEventArgs
        ''' <summary>The key pressed; Nothing when none was.</summary>
        Public Key As Byte?
    End Class

    Public Class DeviceStateChangeEventArgs
        Inherits EventArgs
        ''' <summary>0 idle, 1 waiting for the customer.</summary>
        Public NewState As Byte?
    End Class

    Public Class IPAD
        Public Class MsgData
        End Class

        Public Event CardRequestCompleteEvent(Sender As Object, e As CardRequestCompleteEventArgs)
        Public Event PINRequestCompleteEvent(Sender As Object, e As PINRequestCompleteEventArgs)
        Public Event GetKeyCompleteEvent(Sender As Object, e As GetKeyCompleteEventArgs)
        Public Event DisplayCompleteEvent(Sender As Object, e As DisplayCompleteEventArgs)
        Public Event StateChangedEvent(Sender As Object, e As DeviceStateChangeEventArgs)
        Public Event SignatureCaptureCompleteEvent(Sender As Object, e As SignatureCaptureCompleteEventArgs)
        Public Event DataBlockRcvdEvent(Sender As Object, e As DataBlockCompleteEventArgs)
        Public Event PowerUpICCCompleteEvent(Sender As Object, e As PowerUpICCCompleteEventArgs)
        Public Event SetGetICCAPDUCompleteEvent(Sender As Object, e As SendGetICCAPDUCompleteEventArgs)
        Public Event UpdateDeviceCompleteEvent(Sender As Object, e As UpdateDeviceCompleteEventArgs)
        Public Event DataRequestCompleteEvent(Sender As Object, e As DataRequestCompleteEventArgs)

        Private Connected As Boolean
        ' The number of the latest request, and of the latest one that ended (answered, cancelled or
        ' closed); a newer request replaces a waiting one.
        Private Pending As Integer
        Private Ended As Integer

        Public Sub Connect(Device As IPADDevice)
            If IsNothing(Device) Then Throw New IPADException("No IPAD found")
            Connected = True
        End Sub

        Public Sub Close()
            Connected = False
            Ended = Interlocked.Increment(Pending)
        End Sub

        Private Sub Send(ParamArray Words() As Object)
            If Not Connected Then Throw New IPADException("IPAD not connected")
            Show(String.Join(" ", Words))
        End Sub

        Public ReadOnly Property Version As String
            Get
                If Not Connected Then Throw New IPADException("IPAD not connected")
                Return Setting("version", "IPADLib stand-in")
            End Get
        End Property

        Public Function GetUserConfig() As Integer
            If Not Connected Then Throw New IPADException("IPAD not connected")
            Return Convert.ToInt32(Setting("config", "0"), 16)
        End Function

        Public Sub GetStatus()
            If Not Connected Then Throw New IPADException("IPAD not connected")
            Dim State As Byte = If(Pending = Ended, 0, 1)
            Answer(Sub() RaiseEvent StateChangedEvent(Me, New DeviceStateChangeEventArgs With {.NewState = State}))
        End Sub

        Public Sub CancelOperation()
            If Not Connected Then Throw New IPADException("IPAD not connected")
            Ended = Pending
        End Sub

        Public Sub EndSession()
            Send("ENDSESSION")
            CancelOperation()
            Answer(Sub() RaiseEvent StateChangedEvent(Me, New DeviceStateChangeEventArgs With {.NewState = 0}))
        End Sub

        Public Sub SendPAN(PAN As String)
            Send("SENDPAN", PAN)
        End Sub

        Public Sub SendAmount(Negative As Integer, Amount As String)
            Send("SENDAMOUNT", Negative, Amount)
        End Sub

        Public Sub Display(WaitTime As Integer, Message As Integer)
            Send("DISPLAY", WaitTime, Message)
            Request(WaitTime, Nothing, Sub(Status, Value) RaiseEvent DisplayCompleteEvent(Me, New DisplayCompleteEventArgs With {.OpStatus = If(Status = IPADStatus.Timeout, IPADStatus.Success, Status)}))
        End Sub

        Public Sub SendBitmap(Slot As Integer, Option1 As Integer, Data As Object)
            Dim Bytes As Byte() = If(TryCast(Data, Byte()), New Byte() {})
            Send("SENDBITMAP", Slot, Option1, Bytes.Length)
            Answer(Sub() RaiseEvent DataBlockRcvdEvent(Me, New DataBlockCompleteEventArgs With {.OpStatus = IPADStatus.Success}))
        End Sub

        Public Sub SendMultiData(Kind As Integer, Data As Object)
            Dim Bytes As Byte() = If(TryCast(Data, Byte()), New Byte() {})
            Send("SENDMULTIDATA", Kind, Bytes.Length)
            Answer(Sub() RaiseEvent DataBlockRcvdEvent(Me, New DataBlockCompleteEventArgs With {.OpStatus = IPADStatus.Success}))
        End Sub

        Public Sub RequestSig(WaitTime As Integer, Message As Integer, Tone As Integer)
            Send("REQUESTSIG", WaitTime, Message, Tone)
            Request(WaitTime, "sign", Sub(Status, Value) RaiseEvent SignatureCaptureCompleteEvent(Me, New SignatureCaptureCompleteEventArgs With {.OpStatus = Status}))
        End Sub

        Public Sub RequestPIN(WaitTime As Integer, PINMode As Integer, MinLength As Integer, MaxLength As Integer, Tone As Integer, Option1 As Integer)
            Send("REQUESTPIN", WaitTime, PINMode, MinLength, MaxLength, Tone, Option1)
            Request(WaitTime, "pin", Sub(Status, Value) RaiseEvent PINRequestCompleteEvent(Me, New PINRequestCompleteEventArgs With {.OpStatus = Status}))
        End Sub

        Public Sub SelectCreditDebit(WaitTime As Integer, Tone As Integer)
            Send("SELECTCREDITDEBIT", WaitTime, Tone)
            KeyRequest(WaitTime)
        End Sub

        Public Sub GetResponse(WaitTime As Integer, Message As Integer, KeyMask As Integer, Tone As Integer)
            Send("GETRESPONSE", WaitTime, Message, KeyMask, Tone)
            KeyRequest(WaitTime)
        End Sub

        Public Sub ConfirmAmount(WaitTime As Integer, Tone As Integer)
            Send("CONFIRMAMOUNT", WaitTime, Tone)
            KeyRequest(WaitTime)
        End Sub

        Private Sub KeyRequest(WaitTime As Integer)
            Request(WaitTime, "key", Sub(Status, Value) RaiseEvent GetKeyCompleteEvent(Me, New GetKeyCompleteEventArgs With {.OpStatus = Status, .Key = If(Value Is Nothing, CType(Nothing, Byte?), CByte(Value))}))
        End Sub

        Public Sub RequestDataEntry(WaitTime As Integer, Message As Integer, Tone As Integer)
            Send("REQUESTDATAENTRY", WaitTime, Message, Tone)
            Request(WaitTime, "entry", Sub(Status, Value) RaiseEvent DataRequestCompleteEvent(Me, New DataRequestCompleteEventArgs With {.OpStatus = Status,
                .KSN = If(Value Is Nothing, Nothing, FromHex(Setting("ksn", ""))), .EData = If(Value Is Nothing, Nothing, Text.Encoding.ASCII.GetBytes(Value))}))
        End Sub

        Public Sub RequestCard(WaitTime As Integer, Message As Integer, Tone As Integer)
            Send("REQUESTCARD", WaitTime, Message, Tone)
            Request(WaitTime, "swipe", Sub(Status, Value) RaiseEvent CardRequestCompleteEvent(Me, CardAnswer(Status, Value, False)))
        End Sub

        Public Sub RequestManualCardData(WaitTime As Integer, Message As Integer)
            RequestManualCardData(WaitTime, Message, 0)
        End Sub

        Public Sub RequestManualCardData(WaitTime As Integer, Message As Integer, Option1 As Integer)
            Send("REQUESTMANUALCARDDATA", WaitTime, Message, Option1)
            Request(WaitTime, "manual", Sub(Status, Value) RaiseEvent CardRequestCompleteEvent(Me, CardAnswer(Status, Value, True)))
        End Sub

        ''' <summary>
        ''' A swipe is "track1|track2|track3"; keyed card data stands as track 2. No encryption key is
        ''' loaded in the stand-in, so the encrypted fields carry the track bytes as they are.
        ''' </summary>
        Private Function CardAnswer(Status As IPADStatus, Value As String, Keyed As Boolean) As CardRequestCompleteEventArgs
            Dim Answer As New CardRequestCompleteEventArgs With {.OpStatus = Status, .CardStatus = CardStatus.NoData, .card = New CardData With {.CardStatus = CardStatus.NoData, .OpStatus = Status}}
            If Value Is Nothing Then Return Answer
            Dim Tracks() As String = If(Keyed, New String() {"", Value, ""}, (Value & "||").Split("|"c))
            With Answer.card
                .Track1 = Text.Encoding.ASCII.GetBytes(Tracks(0))
                .Track2 = Text.Encoding.ASCII.GetBytes(Tracks(1))
                .Track3 = Text.Encoding.ASCII.GetBytes(Tracks(2))
                .Track1Status = If(.Track1.Length > 0, 0, 1)
                .Track2Status = If(.Track2.Length > 0, 0, 1)
                .Track3Status = If(.Track3.Length > 0, 0, 1)
                .EncTrack1 = .Track1 : .EncTrack1Status = .Track1Status
                .EncTrack2 = .Track2 : .EncTrack2Status = .Track2Status
                .EncTrack3 = .Track3 : .EncTrack3Status = .Track3Status
                .KSN = FromHex(Setting("ksn", ""))
                .KSNStatus = If(.KSN.Length > 0, 0, 1)
                .CardType = If(Keyed, CardType.Manual, If(Tracks(0).StartsWith("%B"), CardType.Financial, CardType.Other))
                .CardStatus = CardStatus.Success
            End With
            Answer.CardStatus = CardStatus.Success
            Return Answer
        End Function

        Private Shared Function FromHex(Hex As String) As Byte()
            Dim Bytes(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To Bytes.Length - 1
                Bytes(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
            Next
            Return Bytes
        End Function

        Private Sub Answer(Work As Action)
            Dim T As New Thread(Sub() Work()) With {.IsBackground = True}
            T.Start()
        End Sub

        ''' <summary>
        ''' Waits up to WaitTime seconds for the customer's action (Nothing: for none), then ends the
        ''' request with Success and the action's value, Timeout, or Cancelled. A request that a newer
        ''' one or Close replaced ends without an answer.
        ''' </summary>
        Private Sub Request(WaitTime As Integer, Action As String, Done As Action(Of IPADStatus, String))
            Dim Mine As Integer = Interlocked.Increment(Pending)
            Answer(Sub()
                       Dim Deadline As Date = Now.AddSeconds(WaitTime)
                       Do
                           If Pending <> Mine Then Exit Sub
                           If Ended = Mine Then
                               Done(IPADStatus.Cancelled, Nothing)
                               Exit Sub
                           End If
                           If Action IsNot Nothing Then
                               Dim Value As String = TakeAction(Action)
                               If Value IsNot Nothing Then
                                   Ended = Mine
                                   Done(IPADStatus.Success, Value)
                                   Exit Sub
                               End If
                           End If
                           If Now >= Deadline Then Exit Do
                           Thread.Sleep(100)
                       Loop
                       Ended = Mine
                       Done(IPADStatus.Timeout, Nothing)
                   End Sub)
        End Sub
    End Class
End Namespace
