Imports System.Net

' What a web page asks of the program over HTTP (MainClass.URLtoCMDorSetting and the HTTP tables).
Public Class RequestTests
    <Fact>
    Public Sub SubscriptionForAnotherDeviceGetsOnlyTheTimeout()
        ' The poll runs in its own task because the request blocks until data or the timeout
        ' answers it.
        Dim Poll = Threading.Tasks.Task.Run(Function() Ask("thread=LPX&subscribe=" & WebUtility.UrlEncode("DataArrived|elsewhere:1|1500")))
        ' The 500 ms sleep lets the subscription register before the data is sent.
        Threading.Thread.Sleep(500)
        Dim Sender As New MainClass(Frm.HTTPListener, False, "")
        ' The fields are joined by vbBack: this machine and an address, the payload, then the
        ' kind. The data is for this machine, not "elsewhere:1", so the subscriber is not woken
        ' and gets only the timeout answer.
        Sender.ProcessDataArrivedNewProcess(Environment.MachineName & ":10.0.0.1" & vbBack & "payload" & vbBack & "UDPData")
        Assert.Equal("cb({""action"":""timeout""});", Poll.Result)
    End Sub

    <Fact>
    Public Sub UnsubscribeIsAnsweredAndEndsTheTimer()
        Dim Poll = Threading.Tasks.Task.Run(Function() Ask("thread=LPU&subscribe=" & WebUtility.UrlEncode("DataArrived||1500")))
        Threading.Thread.Sleep(500)
        Assert.Equal("cb({""success"":true});", Ask("thread=LPU&unsubscribe=1"))
        ' This counts the timeout answers logged so far.
        Dim Timeouts As Integer = Text.RegularExpressions.Regex.Matches(LogText(), "timeout""}\);").Count
        Threading.Thread.Sleep(1500)
        ' The program sleeps 1500 ms, the subscription's third field, and the count must be
        ' unchanged. A timer still running after unsubscribe would have logged another timeout.
        Assert.Equal(Timeouts, Text.RegularExpressions.Regex.Matches(LogText(), "timeout""}\);").Count)
    End Sub

    <Fact>
    Public Sub DebugKeySetsTheLogLevel()
        ' LogsLevel holds the debug value as text, so it is compared with "1" and "3".
        Ask("debug=1")
        Assert.Equal("1", LogsLevel)
        Ask("debug=3")
        Assert.Equal("3", LogsLevel)
    End Sub

    ' A value holds "&name=value" pairs; a pair's value may hold "=", and a part without "=" is a name.
    <Fact>
    Public Sub PairsInsideAValueKeepTheirWholeValue()
        ' The decoded cmd1 value carries "&cmd2=ERRORMESSAGE|LOGONLY|a=b&fish". cmd2 keeps
        ' everything after its first "=", so its value is "ERRORMESSAGE|LOGONLY|a=b", and "fish"
        ' becomes a name with no value. The request still succeeds.
        Assert.Equal("cb({""success"":true});", Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|one&cmd2=ERRORMESSAGE|LOGONLY|a=b&fish")))
        ' LastResult reads the latest LOGONLY result line, which must be the whole "a=b".
        Assert.Equal("a=b", LastResult("LOGONLY"))
    End Sub

    <Fact>
    Public Sub DebugPageShowsTheResultsAsText()
        Try
            ' debug=YES turns the answer into an HTML page. "a<i>b" appears HTML-encoded inside a
            ' <p>, not as markup.
            Assert.Contains("<p>a&lt;i&gt;b</p>", Ask("debug=YES&cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|a<i>b")))
        Finally
            ' debug=NO sits in Finally so the other tests get callback answers again.
            Ask("debug=NO")
        End Try
    End Sub

    <Fact>
    Public Sub PasswordAtTheStartOfALogLineIsMasked()
        Port()
        ' The log line is written on the window's thread. The text between %2508 and %2509 after
        ' Password becomes asterisks: 12 here, as many as "plain-secret" has characters.
        LogItMsgCallBack(-3, "Password%2508plain-secret%2509 logged")
        WaitFor(Function() LogText().Contains("Password%2508************%2509 logged"))
        Assert.DoesNotContain("plain-secret", LogText())
    End Sub

    ' A double click on the log shows the lines that hold the selected text, taken as plain text.
    <Fact>
    Public Sub LogFilterTakesTheSelectionAsText()
        Port()
        ' "`", "[" and "#" have meaning in match patterns, so this line checks that the filter
        ' takes them literally.
        LogItMsgCallBack(-3, "List`1[System.String #1 filtered")
        WaitFor(Function() LogText().Contains("filtered"))
        Dim Shown As String = Frm.Invoke(New Func(Of String)(Function()
                                                                 ' The selection covers "[System.String #1", which is
                                                                 ' 17 characters.
                                                                 Frm.LogMsg.Select(Frm.LogMsg.Text.IndexOf("[System.String #1"), 17)
                                                                 ' OnDoubleClick is not public, so it is called
                                                                 ' through reflection on the UI thread, as a user's
                                                                 ' double click would raise it.
                                                                 GetType(Windows.Forms.Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Frm.LogMsg, {EventArgs.Empty})
                                                                 Return Frm.LogMsgSelected.Text
                                                             End Function))
        Assert.Contains("List`1[System.String #1 filtered", Shown)
        Assert.DoesNotContain("Keeping", Shown)
    End Sub

    <Fact>
    Public Sub EveryRequestBesideKeptThreadsIsAnswered()
        ' Each request names a new thread, and every one of the 200 must still get the success
        ' answer.
        For i = 1 To 200
            Assert.Equal("cb({""success"":true});", Ask("thread=Kept" & i))
        Next
    End Sub

    <Fact>
    Public Sub SessionsSavedOnQuitComeBackAtTheNextStart()
        Port()
        Dim Listener As New CalneFen.HTTP(Frm)
        ' Only SessionID is read back; the other three values fill the row's remaining columns.
        Listener.GetSessionTable.Rows.Add("S-saved", "/tmp/routines", Nothing, False)
        ' Disposing the listener writes its session table out, and the next HTTP object imports
        ' it, as the "Rows imported" log line shows.
        Listener.Dispose()
        Dim NextStart As New CalneFen.HTTP(Frm)
        ' The saved row comes back as the first row of the new table.
        Assert.Equal("S-saved", NextStart.GetSessionTable.Rows(0)("SessionID"))
        Assert.Contains("Rows imported from XML File:1", LogText())
    End Sub
End Class
