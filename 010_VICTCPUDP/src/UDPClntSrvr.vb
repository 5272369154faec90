#Region " Imports "

Imports System
Imports System.Collections
Imports System.Data
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Dns
Imports System.Net.Sockets
Imports System.IO.Ports
Imports Microsoft.Win32

#End Region

''' <summary>
''' Wraps one TCP client connection and one UDP receiver per instance, and passes each received
''' message to the host object as a delimited string.
''' </summary>
Public Class UDPClntSrvr
    Implements IDisposable

#Region " UDPClntSrvr Class Objs, Props & Vars"

    Private UDPReceiver As UdpClient = Nothing
    Private UDPSender As UdpClient = Nothing
    Private TCPClient As TcpClient = Nothing
    Private TCPServer As TcpListener = Nothing
    Private TCPSocket As Socket
    Private TCPReceiveBuf As Byte()
    Public DataArrivedStr As String
    Public MainClassObj As Object
    Private Ep As IPEndPoint
    Private disposedValue As Boolean  'To detect redundant calls

#End Region 'UDPClntSrvr Class Objs, Props & Vars

#Region " UDPClntSrvr Class Methods"

    'New Method
    Public Sub New(ByVal iMainClassObj As Object)
        ' MainClassObj is late bound, so it must expose LogitMsg, KeepThreadAlive and
        ' SetKeepThreadAlive, or the call fails at run time.
        Try
            Me.MainClassObj = iMainClassObj
            Me.MainClassObj.LogitMsg(3, "New TCPUDPClntSrvr Class Created")
            ' The host's keep-alive flag is only switched on here, never off.
            If Not Me.MainClassObj.KeepThreadAlive Then
                Me.MainClassObj.SetKeepThreadAlive(True, "UPDThread")
            End If
        Catch ex As Exception
            Me.MainClassObj.LogItMsg(1, "2-0003", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Params are read by position from the "VarChar" and "VarBlob" columns. The result is "OK", an
    ''' error code with exception details, or received text. A command name that is not listed
    ''' returns an empty string.
    ''' </summary>
    Public Function ProcessCmd(ByVal VICCmds As String, ByVal Params As System.Data.DataRow()) As String

        Dim myStr As String = ""

        Select Case (VICCmds.ToUpper)
            Case ("TCPCLOSE") : 'Force Close of TCP Connection
                Try
                    If Not (IsNothing(Me.TCPSocket)) Then
                        ' Shutdown runs before Disconnect and Dispose so both directions stop
                        ' first; a socket that never connected or lost its peer has neither to
                        ' stop. Clearing the fields lets the next STARTTCP or SENDTCP build a
                        ' fresh client.
                        If Me.TCPSocket.Connected Then
                            Me.TCPSocket.Shutdown(SocketShutdown.Both)
                            Me.TCPSocket.Disconnect(False)
                        End If
                        Me.TCPSocket.Dispose()  'Added To Insure Socket Reset Completely, hopefully, as needed
                        Me.TCPSocket = Nothing
                        If Not (IsNothing(Me.TCPClient)) Then
                            Me.TCPClient.Close()
                            Me.TCPClient = Nothing
                        End If
                    End If
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0013)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("STARTTCP") : 'StartupTCP Client Port Tx/Rx
                Try
                    If (IsNothing(Me.TCPClient)) Then
                        Me.TCPClient = New TcpClient
                    End If
                    If (IsNothing(Me.TCPSocket)) Then
                        Me.TCPSocket = Me.TCPClient.Client
                        ' ReuseAddress has to be set before Connect binds the socket, or it does
                        ' not apply to this connection.
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, False)
                    End If
                    If (Not Me.TCPSocket.Connected) Then
                        ' ReDim takes an upper bound, so the buffer holds Params(2) + 1 bytes; for
                        ' example, 1024 gives 1025 bytes. A connection keeps the buffer its
                        ' pending receive fills.
                        ReDim Me.TCPReceiveBuf(CInt(Params(2)("VarChar")))
                        Me.TCPSocket.Connect(Params(0)("VarChar"), CInt(Params(1)("VarChar")))
                        ' Receiving is armed only right after a new connection. TCPDataArrived
                        ' re-arms it after each callback that brought data.
                        Me.TCPSocket.BeginReceive(Me.TCPReceiveBuf, _
                                       0, _
                                       Me.TCPReceiveBuf.Length, _
                                       0, _
                                       New AsyncCallback(AddressOf TCPDataArrived), _
                                       Me)
                    End If
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0008)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("STARTTCPSERVER") : 'StartupTCP Server - Still needs work to be a server
            Case ("SENDTCP") : 'Send TCP Data-Blocking Sync
                Try  'Worked only in ASYNC Mode
                    'Build Packet
                    If (IsNothing(Me.TCPClient)) Then
                        Me.TCPClient = New TcpClient
                    End If
                    ' Takes the client's own socket when none is held, so the options below and
                    ' the stream write act on the same connection.
                    If ((Not IsNothing(Me.TCPClient) Or IsNothing(Me.TCPSocket)) AndAlso IsNothing(Me.TCPSocket)) Then
                        Me.TCPSocket = Me.TCPClient.Client
                    End If
                    Dim txdata As Byte()
                    If (Not IsDBNull(Params(2)("VarBlob"))) Then
                        ReDim txdata(Params(2)("VarBlob").Length + 1)
                        txdata = CType(Params(2)("VarBlob"), Byte())
                    Else
                        ReDim txdata((Params(2)("VarChar").Length) + 1)
                        txdata = Encoding.ASCII.GetBytes(Params(2)("VarChar"))
                    End If
                    Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, False)
                    If (Me.TCPSocket.Connected) Then
                        Me.TCPClient.GetStream.Write(txdata, 0, txdata.Length)
                    Else
                        ' The send buffer is sized to this packet before the connection is made.
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, txdata.Length)
                        Me.TCPSocket.Connect(Params(0)("VarChar"), CInt(Params(1)("VarChar")))
                        Me.TCPClient.GetStream.Write(txdata, 0, txdata.Length)
                    End If
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0012)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("SENDTCPASYNC")
                Try
                    'Build Packet
                    Dim SendTimeOut As Integer
                    ' A timeout parameter of 0 becomes -1, which the socket treats as no timeout.
                    If CInt(Params(4)("VarChar")) = 0 Then SendTimeOut = -1 Else SendTimeOut = CInt(Params(4)("VarChar"))
                    Dim RcvTimeOut As Integer
                    If CInt(Params(5)("VarChar")) = 0 Then RcvTimeOut = -1 Else RcvTimeOut = CInt(Params(5)("VarChar"))
                    If (IsNothing(Me.TCPClient)) Then
                        Me.TCPClient = New TcpClient
                    End If
                    If (IsNothing(Me.TCPSocket)) Then
                        Me.TCPSocket = Me.TCPClient.Client
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, False)
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                        Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Debug, True)
                    End If
                    Dim txdata As Byte()
                    If (Not IsDBNull(Params(2)("VarBlob"))) Then
                        ReDim txdata(Params(2)("VarBlob").Length + 1)
                        txdata = CType(Params(2)("VarBlob"), Byte())
                    Else
                        ReDim txdata((Params(2)("VarChar").Length) + 1)
                        txdata = Encoding.ASCII.GetBytes(Params(2)("VarChar"))
                    End If
                    Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, txdata.Length)
                    Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, SendTimeOut)
                    Me.TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, RcvTimeOut)
                    ' Params from index 8 on are "pattern=bytes" pairs. They are applied in order,
                    ' each to the output of the previous one.
                    If (Params.Length >= 8) Then 'Replace Specialized Bytes In TX String - Used to replace fields with changing data like ID, Checksum, etc.
                        For MyLoop As Integer = 8 To (Params.Length - 1) Step 1
                            txdata = Me.ReplaceBytes(txdata, CStr(Params(MyLoop)("VarChar").split("=")(0)), CStr(Params(MyLoop)("VarChar").split("=")(1)))
                        Next
                    End If
                    If (Me.TCPSocket.Connected) Then
                        Me.TCPClient.GetStream.Write(txdata, 0, txdata.Length)
                    Else
                        Me.TCPSocket.Connect(Params(0)("VarChar"), CInt(Params(1)("VarChar")))
                        Me.TCPClient.GetStream.Write(txdata, 0, txdata.Length)
                    End If
                    'Receive The Reply
                    Dim tempbuf(CInt(Params(6)("VarChar"))) As Byte
                    ' Read returns as soon as any data arrives, or fails after RcvTimeOut. Bytes
                    ' it does not fill stay zero.
                    Me.TCPClient.GetStream.Read(tempbuf, 0, tempbuf.Length)
                    If (Params.Length >= 4) Then  'Need To Return Received Data From TCP Device If Desired
                        If (Params(3)("VarChar") = "") Then
                            ' This decodes the whole buffer, including trailing zero bytes.
                            myStr = System.Text.Encoding.ASCII.GetString(tempbuf, 0, tempbuf.Length)    'If Params(3)("VarChar") is empty, then return all of buffer
                        Else
                            ' The result is the tag in Params(3), then a Bell, then the reply text
                            ' cut at the first NUL.
                            myStr = Params(3)("VarChar") & Chr(7) & (Encoding.UTF8.GetString(tempbuf).Split(ControlChars.NullChar)(0))
                        End If
                    Else
                        myStr = System.Text.Encoding.ASCII.GetString(tempbuf, 0, tempbuf.Length)
                    End If
                Catch ex As Exception
                    myStr = "(2-0011)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("STARTUDP") 'Start of UDP Receiver Port Rx
                Try
                    If (IsNothing(Me.UDPReceiver)) Then
                        ' Only one receiver is kept. A later STARTUDP, even with another port,
                        ' only logs.
                        Me.UDPReceiver = New UdpClient(CInt(Params(0)("VarChar")))
                        Try
                            Me.UDPReceiver.AllowNatTraversal(True)
                        Catch ex As SocketException 'The protection level is Windows' own; elsewhere the receiver runs without it.
                        End Try
                        Me.UDPReceiver.BeginReceive(New AsyncCallback(AddressOf UDPDataArrived), Me)
                        Me.MainClassObj.LogitMsg(3, "Startup of UDP for Localhost on PORT " & Params(0)("VarChar"))
                    Else
                        Me.MainClassObj.LogitMsg(3, "UDP Already Started For Port " & Params(0)("VarChar"))
                    End If
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0005)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("SENDUDPDATA") 'Data Transmission Via UDP, Only Port 1 (Terminal 1) Supported
                Try
                    Dim UDPtext As Byte()
                    ' Sends Params(2) through Params(Count - 1) as separate datagrams to host
                    ' Params(0) and port Params(1), each from a new UdpClient.
                    For MyLoop As Integer = 3 To (Params.Count) Step 1 'MUST Limit For the Count 
                        Me.UDPSender = New UdpClient
                        UDPtext = Encoding.ASCII.GetBytes(Params(MyLoop - 1)("VarChar"))
                        Me.UDPSender.Send(UDPtext, UDPtext.Length, Params(0)("VarChar"), CInt(Params(1)("VarChar")))
                        Me.UDPSender.Close()
                    Next MyLoop
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0006)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case ("PAUSE") 'Delay Routine Call
                Try
                    ' The value is milliseconds. A negative value other than -1 throws and returns
                    ' "(2-0007)".
                    Thread.Sleep(CInt(Params(0)("VarChar")))
                    myStr = "OK"
                Catch ex As Exception
                    myStr = "(2-0007)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
        End Select

        Return myStr

    End Function

    'Replace Bytes function
    Public Function ReplaceBytes(ByVal Bytes As Byte(), ByVal Pattern As String, ByVal NewBytes As String) As Byte()

        'Create String With Place Marker Where Bytes Needed
        Dim BufferStr As String
        Dim BufferStr1 As String
        Dim BufferStr2 As String
        Dim ReplaceByteArray As Byte()
        Dim NewByteArray As Byte()

        ' Decodes with Latin-1 (28591), one character for each byte, and splits at the first
        ' occurrence of the pattern; the next pair replaces the next one. If the pattern is absent,
        ' Substring throws and the exception reaches the caller's Catch.
        BufferStr = System.Text.Encoding.GetEncoding(28591).GetString(Bytes)
        BufferStr1 = BufferStr.Substring(0, BufferStr.IndexOf(Pattern, StringComparison.Ordinal))
        BufferStr2 = BufferStr.Substring(BufferStr1.Length + Pattern.Length)

        'ReplaceByteArray will be filled with the comma delimited Byte Strings
        'Lets get the Byte Array into a storage Byte Array, sized by the number of commas in the string + 1
        ReDim ReplaceByteArray(NewBytes.Split(",").Count - 1)
        ' Each comma-separated decimal item becomes one byte, so it must be 0 to 255; for example,
        ' "1,255" gives {1, 255}.
        For MyLoop As Integer = 0 To (ReplaceByteArray.Length - 1) Step 1
            ReplaceByteArray(MyLoop) = NewBytes.Split(",")(MyLoop)
        Next

        'Create our final Byte Array to return
        ReDim NewByteArray((BufferStr1.Length + ReplaceByteArray.Length + BufferStr2.Length) - 1)
        ' Offsets use string lengths, which equal byte counts in Latin-1, so the parts before and
        ' after the pattern are copied from the packet itself.
        ' The ReDim upper bound is the length less one; for example, "AB", {1,2} and "C" give
        ' 5 bytes.
        System.Buffer.BlockCopy(Bytes, 0, NewByteArray, 0, BufferStr1.Length)
        System.Buffer.BlockCopy(ReplaceByteArray, 0, NewByteArray, BufferStr1.Length, ReplaceByteArray.Length)
        System.Buffer.BlockCopy(Bytes, BufferStr1.Length + Pattern.Length, NewByteArray, (BufferStr1.Length + ReplaceByteArray.Length), BufferStr2.Length)
        Return NewByteArray

    End Function

    ''' <summary>
    ''' The message has the form Computer:Address&lt;BS&gt;Payload&lt;BS&gt;UDPData. Colons in the
    ''' payload become Back characters, and the address is added only when the payload has no colon.
    ''' Here the address is always loopback.
    ''' </summary>
    Public Sub TCPDataArrived(ByVal Ia As System.IAsyncResult)
        Try
            ' Get IP address this computer is assigned to for the output data
            Dim IPaddr As IPAddress = IPAddress.Loopback
            Dim Localep As IPEndPoint = New IPEndPoint(IPaddr, 0)
            Dim Received As Integer = Me.TCPSocket.EndReceive(Ia)
            If (Received = 0) Then Exit Sub 'Connection Closed, Stop Receiving
            Dim DataArriveBuffer As String = System.Text.Encoding.ASCII.GetString(Me.TCPReceiveBuf, 0, Received)
            If (DataArriveBuffer.Split(":").Count = 1) Then
                DataArriveBuffer = Localep.Address.ToString & ControlChars.Back & DataArriveBuffer
                DataArriveBuffer = My.Computer.Name & ":" & DataArriveBuffer & ControlChars.Back & "UDPData"
            Else
                DataArriveBuffer = DataArriveBuffer.Replace(":", ControlChars.Back)
                DataArriveBuffer = My.Computer.Name & ":" & DataArriveBuffer & ControlChars.Back & "UDPData"
            End If
            Me.DataArrivedStr = DataArriveBuffer
            ' The message string is built before the buffer is re-armed, so refilling the buffer
            ' cannot change it.
            Me.TCPSocket.BeginReceive(Me.TCPReceiveBuf, _
                                              0, _
                                              Me.TCPReceiveBuf.Length, _
                                              0, _
                                              New AsyncCallback(AddressOf TCPDataArrived), _
                                              Me)
            'Trigger Next Process To Run
            Me.MainClassObj.ProcessDataArrivedNewProcess(DataArriveBuffer)
            Me.MainClassObj.LogitMsg(3, "TCP DataArrived: " & DataArriveBuffer)
        Catch ex As Exception
            Me.MainClassObj.LogItMsg(1, "2-0009", ex)
        End Try
    End Sub

    'Put Receiving UDP Data I Wrote In Here
    Public Sub UDPDataArrived(ByVal result As IAsyncResult)
        ' After Dispose clears UDPReceiver, a late callback does nothing.
        If (Not IsNothing(Me.UDPReceiver)) Then
            Try
                Dim UDPresults As Byte() = New Byte(200) {}
                ' Get IP address this computer is assigned to for the output data
                Dim IPaddr As IPAddress = IPAddress.Loopback
                Dim Localep As IPEndPoint = New IPEndPoint(IPaddr, 0)
                Me.MainClassObj.LogitMsg(3, "UDP DataArrived (Begin): " & Me.DataArrivedStr)
                ' EndReceive overwrites Localep with the sender's endpoint, so the address put
                ' into the message is the sender's, not loopback.
                UDPresults = Me.UDPReceiver.EndReceive(result, Localep)
                Dim ArrivedStr As String = Encoding.ASCII.GetString(UDPresults)
                If (ArrivedStr.Split(":").Count = 1) Then
                    ArrivedStr = Localep.Address.ToString & ControlChars.Back & ArrivedStr
                    ArrivedStr = My.Computer.Name & ":" & ArrivedStr & ControlChars.Back & "UDPData"
                Else
                    ArrivedStr = ArrivedStr.Replace(":", ControlChars.Back)
                    ArrivedStr = My.Computer.Name & ":" & ArrivedStr & ControlChars.Back & "UDPData"
                End If
                Me.DataArrivedStr = ArrivedStr
                ' This must run before the host processes the message. An exception before this
                ' line stops all further UDP receiving.
                Me.UDPReceiver.BeginReceive(New AsyncCallback(AddressOf UDPDataArrived), Me) 'Don't Forget To Reup Receive!!!!
                Me.MainClassObj.ProcessDataArrivedNewProcess(ArrivedStr)
                Me.MainClassObj.LogitMsg(3, "UDP DataArrived (End): " & ArrivedStr)
            Catch ex As Exception
                Me.MainClassObj.LogItMsg(1, "2-0004", ex)
            End Try
        End If
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disconnect(True) allows the sockets to be reused; only a connected socket has one to end.
        If Not Me.disposedValue Then  'Dispose initialized Components
            If disposing Then  'If Disposing Equals True, dispose all managed and unmanaged resources
                'Dispose managed resources.
                If Not (IsNothing(Me.UDPReceiver)) Then
                    If Me.UDPReceiver.Client.Connected Then
                        Me.UDPReceiver.Client.Shutdown(SocketShutdown.Both)
                        Me.UDPReceiver.Client.Disconnect(True)
                    End If
                    Me.UDPReceiver.Close()
                    Me.UDPReceiver = Nothing
                End If
                If Not (IsNothing(Me.TCPClient)) Then
                    If Me.TCPSocket.Connected Then Me.TCPSocket.Disconnect(True)
                    Me.TCPSocket.Close(-1)
                    Me.TCPClient.Close()
                End If
            End If
        End If  'Set Disposedvalue to true once this fcn has been called, keep from being called again
        ' This is set even when disposing is False, so managed cleanup is then skipped for good.
        Me.disposedValue = True
    End Sub

    'The following exists because of IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region 'UDPClntSrvr Class Methods

End Class 'End of UDPClntSrvr Class
