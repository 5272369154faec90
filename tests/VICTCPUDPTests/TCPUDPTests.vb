Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' The TCPUDP plug-in through a request (HTTP, MainClass, CmdsClass).
Public Class TCPUDPTests
    Private Shared Function Cmd(N As Integer, Text As String) As String
        Return "&cmd" & N & "=" & WebUtility.UrlEncode(Text)
    End Function

    <Fact>
    Public Sub DatagramOnAStartedPortAnswersTheLongPoll()
        ' STARTUDP opens port 29731 first, so the datagram sent later has a listener; the long
        ' poll runs on its own task because Ask blocks until data arrives or the poll times out.
        Ask(Cmd(1, "TCPUDP|STARTUDP|29731"))
        Dim Poll = Threading.Tasks.Task.Run(Function() Ask("thread=LP1&subscribe=" & WebUtility.UrlEncode("DataArrived||10000")))
        ' The one-second pause lets the subscription register before the datagram goes out; a
        ' datagram sent earlier could arrive before anyone is waiting for it.
        Threading.Thread.Sleep(1000)
        Using Sender As New UdpClient
            Sender.Send(Encoding.ASCII.GetBytes("hello"), 5, "127.0.0.1", 29731)
        End Using
        Dim Answer As String = Poll.Result
        Assert.Contains("""location"":""" & Environment.MachineName & ":127.0.0.1"",""dataarrivedtype"":""udpdata"",""dataarrived"":""hello""", Answer)
        Assert.Contains("ProcessingData, Data Arrived", LogText())
    End Sub

    <Fact>
    Public Sub LongPollWithNoDataEndsInTimeout()
        ' Nothing arrives for "nosuchdevice" within the 500 in the subscription, so the whole
        ' answer is just the timeout callback.
        Assert.Equal("cb({""action"":""timeout""});", Ask("thread=LP2&subscribe=" & WebUtility.UrlEncode("DataArrived|nosuchdevice|500")))
    End Sub

    <Fact>
    Public Sub SendUDPDataSendsEachParameterAsADatagram()
        Using Receiver As New UdpClient(29732)
            ' The receiver is bound before the command runs, so both datagrams are caught; each
            ' field after host and port is read back as one datagram, in order.
            Ask(Cmd(1, "TCPUDP|SENDUDPDATA|127.0.0.1|29732|first|second"))
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            Assert.Equal("first", Encoding.ASCII.GetString(Receiver.Receive(From)))
            Assert.Equal("second", Encoding.ASCII.GetString(Receiver.Receive(From)))
        End Using
    End Sub

    <Fact>
    Public Sub SendTCPAsyncReplacesBytesAndTagsTheReply()
        Dim Server As New TcpListener(IPAddress.Loopback, 29733)
        Server.Start()
        Dim Serve = Threading.Tasks.Task.Run(Function()
                                                 Using Client = Server.AcceptTcpClient()
                                                     Dim Buf(99) As Byte
                                                     Dim Got As Integer = Client.GetStream.Read(Buf, 0, 100)
                                                     Client.GetStream.Write(Encoding.ASCII.GetBytes("ACK"), 0, 3)
                                                     Return Buf.Take(Got).ToArray
                                                 End Using
                                             End Function)
        ' Each pair replaces the next occurrence of its pattern; a tab in the packet is only data.
        Ask("thread=TCP1" & Cmd(1, "TCPUDP|SENDTCPASYNC|127.0.0.1|29733|A" & vbTab & "XBXC|tag|2000|2000|64|unused|X=1,200|X=3"))
        Server.Stop()
        ' Worked through: the packet "A<tab>XBXC" has its first X replaced by bytes 1,200 and its
        ' next X by byte 3, giving A(65), tab(9), 1, 200, B(66), 3, C(67); the tab passes through
        ' unchanged.
        Assert.Equal(New Byte() {65, 9, 1, 200, 66, 3, 67}, Serve.Result)
        ' The logged result is the tag, a Chr(7) separator, then the server's reply "ACK".
        Assert.Matches("Command:SENDTCPASYNC;[^\r\n]*Result:tag" & Chr(7) & "ACK", LogText())
    End Sub

    <Fact>
    Public Sub StartTCPThenSendTCPAndClose()
        Dim Server As New TcpListener(IPAddress.Loopback, 29734)
        Server.Start()
        Dim Serve = Threading.Tasks.Task.Run(Function()
                                                 Using Client = Server.AcceptTcpClient()
                                                     Dim Buf(99) As Byte
                                                     Return Encoding.ASCII.GetString(Buf, 0, Client.GetStream.Read(Buf, 0, 100))
                                                 End Using
                                             End Function)
        ' All four numbered commands travel in one request on thread TCP2 and the whole request
        ' answers success; the server task only has to receive "ping" before the close.
        Assert.Equal("cb({""success"":true});", Ask("thread=TCP2" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29734|64") & Cmd(2, "TCPUDP|SENDTCP|127.0.0.1|29734|ping") &
                                                      Cmd(3, "TCPUDP|PAUSE|10") & Cmd(4, "TCPUDP|TCPCLOSE")))
        Server.Stop()
        Assert.Equal("ping", Serve.Result)
        Assert.Matches("Command:TCPCLOSE;[^\r\n]*Result:OK", LogText())
    End Sub

    <Fact>
    Public Sub TCPDataArrivesAsReceivedAndAClosedConnectionStopsIt()
        Dim Server As New TcpListener(IPAddress.Loopback, 29735)
        Server.Start()
        Dim Poll = Threading.Tasks.Task.Run(Function() Ask("thread=LP3&subscribe=" & WebUtility.UrlEncode("DataArrived||10000")))
        Threading.Thread.Sleep(1000)
        ' The log keeps arrivals from earlier tests, so the count is taken before connecting and
        ' later compared with exactly one more.
        Dim Before As Integer = RegularExpressions.Regex.Matches(LogText(), "TCP DataArrived:").Count ' other tests' arrivals
        Ask("thread=TCP3" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29735|64"))
        Using Client = Server.AcceptTcpClient()
            Client.GetStream.Write(Encoding.ASCII.GetBytes("order 17 ready"), 0, 14)
        End Using
        Server.Stop()
        ' The arrived text comes back form-encoded, with spaces as "+".
        Assert.Contains("""dataarrived"":""order+17+ready""}", Poll.Result)
        ' After the client has closed, the pause gives any further arrival time to be logged, so
        ' an extra entry from the closed connection would show up in the count.
        Threading.Thread.Sleep(1000)
        Assert.Equal(Before + 1, RegularExpressions.Regex.Matches(LogText(), "TCP DataArrived:").Count)
    End Sub

    <Fact>
    Public Sub TCPDataArrivingBackToBackIsEachPassedOnOnce()
        Dim Server As New TcpListener(IPAddress.Loopback, 29736)
        Server.Start()
        ' The last field here is 3 rather than 64, while the client writes 16 bytes in one go.
        Ask("thread=TCP4" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29736|3"))
        Using Client = Server.AcceptTcpClient()
            Client.GetStream.Write(Encoding.ASCII.GetBytes("aaaabbbbccccdddd"), 0, 16)
            Threading.Thread.Sleep(2000)
        End Using
        Server.Stop()
        For Each Part In {"aaaa", "bbbb", "cccc", "dddd"}
            ' Each four-letter chunk must appear in exactly one DataArrived log line: none lost,
            ' none repeated.
            Assert.Equal(1, RegularExpressions.Regex.Matches(LogText(), "TCP DataArrived: [^\r\n]*" & Part).Count)
        Next
    End Sub

    <Fact>
    Public Sub StartTCPAgainWhileConnectedKeepsTheArrivingData()
        Dim Server As New TcpListener(IPAddress.Loopback, 29737)
        Server.Start()
        Ask("thread=TCP5" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29737|64"))
        Using Client = Server.AcceptTcpClient()
            ' A second STARTTCP on the same thread while the first connection is accepted; data
            ' written afterwards must still reach the log.
            Ask("thread=TCP5" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29737|64"))
            Client.GetStream.Write(Encoding.ASCII.GetBytes("second start"), 0, 12)
            ' In the log entry, ChrW(8) separates the location from the data.
            WaitFor(Function() LogText().Contains("TCP DataArrived: " & Environment.MachineName & ":127.0.0.1" & ChrW(8) & "second start"))
        End Using
        Server.Stop()
    End Sub

    <Fact>
    Public Sub TCPCloseAfterAFailedConnectAnswersOK()
        ' Nothing listens on 29738, so STARTTCP logs error (2-0008), yet the following TCPCLOSE
        ' still answers OK.
        Ask("thread=TCP6" & Cmd(1, "TCPUDP|STARTTCP|127.0.0.1|29738|64") & Cmd(2, "TCPUDP|TCPCLOSE"))
        Assert.Matches("Command:STARTTCP;[^\r\n]*Result:\(2-0008\)", LogText())
        Assert.Equal("OK", LastResult("TCPCLOSE"))
    End Sub

    <Fact>
    Public Sub BadPortGivesTheErrorText()
        ' A non-numeric port makes STARTUDP log error (2-0005).
        Ask(Cmd(1, "TCPUDP|STARTUDP|notaport"))
        Assert.Matches("Command:STARTUDP;[^\r\n]*Result:\(2-0005\)", LogText())
    End Sub
End Class
