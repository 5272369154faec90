Imports System.Net
Imports System.IO

' The fingerprint reader (M2SYS) through requests; one form kept alive under thread M2, as one reader.
Public Class M2SysTests
    Private Function Server() As String
        ' The server's enrolled prints are kept one per line: the ID, a tab, then the print's
        ' text.
        Return Path.Combine(DeviceDir, "m2sys-server.txt")
    End Function

    Private Sub Scan(Finger As String)
        ' A scan means writing this file: the serial on the first line and the print on the
        ' second. The serial 1234 shows up again in the logged Data Arrived entry as machine:1234.
        File.WriteAllText(Path.Combine(DeviceDir, "m2sys-reader.txt"), "serial=1234" & vbLf & Finger & vbLf)
    End Sub

    Private Function M2(ParamArray Cmds() As String) As String
        ' Every request starts with SETSERVER on thread M2, so the same kept-alive reader is
        ' pointed at the server before the given commands, which are numbered from cmd2. M2() with
        ' no arguments only sets the server.
        Dim Query As String = "thread=M2&cmd1=" & WebUtility.UrlEncode("M2SYS|SETSERVER|localhost|9000|0")
        For i As Integer = 0 To Cmds.Length - 1
            Query &= "&cmd" & (i + 2) & "=" & WebUtility.UrlEncode("M2SYS|" & Cmds(i))
        Next
        Return Ask(Query)
    End Function

    <Fact>
    Public Sub ScanAfterSetServerReachesRoutineAndLongPoll()
        File.WriteAllText(Server, "000000042" & vbTab & "alice-thumb" & vbLf)
        Assert.Equal("cb({""success"":true});", M2() & "")
        ' The routine is registered in its own request before the subscription, so the scan both
        ' runs ScanArrived and answers the poll.
        Ask("dataarrivedroutine=" & WebUtility.UrlEncode("|ScanArrived"))
        ' The subscribe request answers only once data arrives, so it runs on a task, and the
        ' one-second sleep lets it register before the scan.
        Dim Poll As Task(Of String) = Task.Run(Function() Ask("subscribe=" & WebUtility.UrlEncode("DataArrived||20000")))
        Threading.Thread.Sleep(1000)
        Scan("alice-thumb")
        ' The answer carries the enrolled ID that matches the scanned print, not the print itself.
        Assert.Contains("""dataarrived"":""000000042""", Poll.Result)
        Assert.Contains("Processing Commands for Data Arrived:ScanArrived", LogText())
    End Sub

    <Fact>
    Public Sub EnrollUserRegistersTheNextScan()
        File.WriteAllText(Server, "")
        M2("ENROLLUSER|000000101")
        Scan("bob-index")
        ' Enrollment finishes after the request returns, so WaitFor polls until the server pairs
        ' the new ID with the scanned print.
        WaitFor(Function() File.ReadAllText(Server).Contains("000000101" & vbTab & "bob-index"))
    End Sub

    <Fact>
    Public Sub EnrollUserOfAnEnrolledScanSendsTheNotification()
        File.WriteAllText(Server, "000000042" & vbTab & "alice-thumb" & vbLf)
        M2("ENROLLUSER|000000102")
        Scan("alice-thumb")
        ' The notification command is made in the MainClass that keeps the reader alive.
        Dim Keeper As Object = Frm.HTTPListener.GetDedicatedThreadTable.Select("ObjectName = 'M2SysThread'")(0)("ObjectHandle")
        ' The second table of its command dataset is searched with LIKE, and the '*' wildcards
        ' allow any text around the notice that names the already-enrolled ID.
        WaitFor(Function() CType(Keeper.vbvicCmdsDataSet.Tables(1), DataTable).Select("VarChar LIKE '*Already Linked to Member: 000000042*'").Length > 0)
        ' The print already belongs to another ID, so the new ID must never reach the server.
        Assert.DoesNotContain("000000102", File.ReadAllText(Server))
    End Sub

    <Fact>
    Public Sub DeleteFingersRemovesThePrints()
        File.WriteAllText(Server, "000000201" & vbTab & "carol-thumb" & vbLf)
        M2("DELETEFINGERS|000000201")
        WaitFor(Function() Not File.ReadAllText(Server).Contains("000000201"))
    End Sub

    <Fact>
    Public Sub DeleteFingersWaitAnswersOnceDeleted()
        File.WriteAllText(Server, "000000202" & vbTab & "dan-thumb" & vbLf)
        ' Unlike DELETEFINGERS, this answer comes only after the ID is gone from the server, so no
        ' WaitFor is needed.
        Assert.Equal("cb({""success"":true});", M2("DELETEFINGERSWAIT|000000202"))
        Assert.DoesNotContain("000000202", File.ReadAllText(Server))
    End Sub

    <Fact>
    Public Sub RefreshCacheReadsPrintsEnrolledElsewhere()
        File.WriteAllText(Server, "")
        ' The reader is loaded while the server is still empty; the print added afterwards can
        ' only reach it through REFRESHCACHE.
        M2()
        File.WriteAllText(Server, "000000301" & vbTab & "erin-thumb" & vbLf)
        M2("REFRESHCACHE")
        Scan("erin-thumb")
        ' vbBack separates machine:serial from the matched ID in the logged data.
        WaitFor(Function() LogText.Contains("Data Arrived: " & My.Computer.Name & ":1234" & vbBack & "000000301"))
    End Sub

    <Fact>
    Public Sub ChangeXrefRenamesThePrints()
        File.WriteAllText(Server, "000000401" & vbTab & "fay-thumb" & vbLf)
        M2("CHANGEXREF|000000401|000000402")
        WaitFor(Function() File.ReadAllText(Server).Contains("000000402" & vbTab & "fay-thumb"))
    End Sub

    ' The BioPlugIn client stopped: SETSERVER fails, and a command to the released control still
    ' answers. Thread M2's reader comes first, as the other tests take the first reader's keeper.
    <Fact>
    Public Sub SetServerWithTheClientStoppedFails()
        ' Creating thread M2's reader first keeps it as the first M2SysThread row, which the other
        ' tests read.
        M2()
        File.WriteAllText(Path.Combine(DeviceDir, "m2sys-client.txt"), "stopped")
        Try
            ' A separate thread name gives a new reader, and that reader meets the stopped client.
            Dim Query As String = "thread=M2STOPPED&cmd1=" & WebUtility.UrlEncode("M2SYS|SETSERVER|localhost|9000|0")
            Ask(Query)
            Assert.Equal("BioPlugIn Client not Running", LastResult("SETSERVER"))
            Ask(Query)
            ' The second SETSERVER goes to the released control; it must answer, but not with OK.
            Assert.NotEqual("OK", LastResult("SETSERVER"))
        Finally
            File.Delete(Path.Combine(DeviceDir, "m2sys-client.txt"))
        End Try
    End Sub

    ' The log box scrolls while the reader's form is loaded: an enrolled scan is still identified.
    <Fact>
    Public Sub ScanIsIdentifiedOnceTheLogScrolls()
        File.WriteAllText(Server, "")
        M2("ENROLLUSER|000000501")
        Scan("gus-thumb")
        WaitFor(Function() File.ReadAllText(Server).Contains("000000501"))
        ' Sixty log entries are enough to make the log box scroll before the second scan.
        For i As Integer = 1 To 60
            Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|filling the log " & i))
        Next
        Dim Poll As Task(Of String) = Task.Run(Function() Ask("subscribe=" & WebUtility.UrlEncode("DataArrived||20000")))
        Threading.Thread.Sleep(1000)
        Scan("gus-thumb")
        Assert.Contains("""dataarrived"":""000000501""", Poll.Result)
    End Sub
End Class
