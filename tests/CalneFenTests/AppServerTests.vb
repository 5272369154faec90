Imports System.IO
Imports System.Net

' Routine requests through the AppServer (stand-in: a folder of routine files).
Public Class AppServerTests
    ''' <summary>
    ''' Writes three routine files into a temp folder. Params rows with Identifier 1 and 2 give
    ''' commands 1 and 2 their VarChar text, and each text ends with the folder name, so a log line
    ''' shows which folder's routine ran. Greet has two unprocessed LOGONLY commands followed by a
    ''' processed FinalResponse whose &lt;ajaxcallback&gt; text the tests expect back with the
    ''' callback name cb in its place.
    ''' </summary>
    Private Shared Function RoutineFolder(Name As String) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath, Name)
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "Greet.xml"),
            "<Cmds>" &
            "<vicCmd><Identifier>1</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>1</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>false</CmdProcessed><Target>ERRORMESSAGE</Target><Cmd>LOGONLY</Cmd><CmdResultMsg>OK</CmdResultMsg></vicCmd>" &
            "<vicCmd><Identifier>2</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>2</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>false</CmdProcessed><Target>ERRORMESSAGE</Target><Cmd>LOGONLY</Cmd></vicCmd>" &
            "<vicCmd><Identifier>3</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>3</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>true</CmdProcessed><Target>FinalResponse</Target><Cmd>JSON</Cmd><CmdResultMsg>&lt;ajaxcallback&gt;({""greeted"":true});</CmdResultMsg></vicCmd>" &
            "<Params><Identifier>1</Identifier><SessionID>R</SessionID><SubSessionID /><pOrder>1</pOrder><VarChar>first from " & Name & "</VarChar></Params>" &
            "<Params><Identifier>2</Identifier><SessionID>R</SessionID><SubSessionID /><pOrder>1</pOrder><VarChar>second from " & Name & "</VarChar></Params>" &
            "</Cmds>")
        File.WriteAllText(Path.Combine(Folder, "OnData.xml"),
            "<Cmds><vicCmd><Identifier>1</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>1</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>true</CmdProcessed><Target>Routine</Target><Cmd>OnData</Cmd><CmdResultMsg>seen by " & Name & "</CmdResultMsg></vicCmd></Cmds>")
        File.WriteAllText(Path.Combine(Folder, "Answer.xml"),
            "<Cmds><vicCmd><Identifier>1</Identifier><SessionID>R</SessionID><SubSessionID /><cOrder>1</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>true</CmdProcessed><Target>FinalResponse</Target><Cmd>JSON</Cmd><CmdResultMsg>&lt;ajaxcallback&gt;({""answered"":true});</CmdResultMsg></vicCmd></Cmds>")
        Return Folder
    End Function

    ' The first request of a page names an empty session; later ones go on in the one the server gave.
    Private Shared Function RunGreet(Folder As String, Optional Session As String = "session=&") As String
        ' The default "session=&" names an empty session, as a page's first request does.
        Return Ask(Session & "appserver=" & WebUtility.UrlEncode(Folder) & "&cmd1=" & WebUtility.UrlEncode("|Greet"))
    End Function

    <Fact>
    Public Sub RoutineCommandsRunAndItsAnswerAndSessionAreKept()
        Assert.Equal("cb({""greeted"":true});", RunGreet(RoutineFolder("routines-ok")))
        Assert.Contains("first from routines-ok", LogText())
        Assert.Contains("second from routines-ok", LogText())
        ' The second run again sends an empty session, and it must leave the session the first run
        ' set unchanged.
        Dim Session As String = Frm.VICSessionID
        Assert.False(String.IsNullOrEmpty(Session))
        RunGreet(RoutineFolder("routines-ok"))
        Assert.Equal(Session, Frm.VICSessionID)
    End Sub

    ' A routine that only answers (nothing left to run) keeps its answer.
    <Fact>
    Public Sub RoutineWithOnlyItsAnswerAnswers()
        ' Answer holds only the processed FinalResponse, so nothing runs and its JSON is returned
        ' as is.
        Assert.Equal("cb({""answered"":true});", Ask("session=&appserver=" & WebUtility.UrlEncode(RoutineFolder("routines-answer")) & "&cmd1=" & WebUtility.UrlEncode("|Answer")))
    End Sub

    <Fact>
    Public Sub ServerThatCannotBeReachedAnswersFalse()
        ' A folder that does not exist answers success false and logs a communications failure.
        Assert.Equal("cb({""success"":false});", RunGreet("/nonexistent/routines"))
        Assert.Contains("Communications failure", LogText())
    End Sub

    ' While a server is away, the run is retried (for up to 120 seconds) until it is back.
    <Fact>
    Public Sub ServerThatGoesAwayIsRetriedUntilItIsBack()
        Dim Folder As String = RoutineFolder("routines-gone")
        ' The first run, under the named session "gone", succeeds while the folder exists. The
        ' folder is then deleted, and the task below re-creates it three seconds later. The second
        ' run must therefore succeed by retrying while the folder is away.
        RunGreet(Folder, "session=gone&")
        Directory.Delete(Folder, True)
        Dim Back = Threading.Tasks.Task.Delay(3000).ContinueWith(Sub(t) RoutineFolder("routines-gone"))
        Assert.Equal("cb({""greeted"":true});", RunGreet(Folder, "session=gone&"))
        Assert.Contains("Attempting reconnection to the appserver", LogText())
    End Sub

    <Fact>
    Public Sub DataArrivingFromADeviceRunsItsRoutine()
        RunGreet(RoutineFolder("routines-data"), "session=data&")
        ' Registers the OnData routine for the device "<machine name>:scale". The data line below
        ' is device, value and label, separated by vbBack. Its session "data" is the one whose run
        ' used routines-data, and the log must show that folder's OnData result.
        Ask("dataarrivedroutine=" & WebUtility.UrlEncode(Environment.MachineName & ":scale|OnData"))
        Dim Device As New MainClass(Frm.HTTPListener, False, "")
        Device.SessionID = "data"
        Device.ProcessDataArrivedNewProcess("localhost:scale" & vbBack & "12.5" & vbBack & "Weight")
        Assert.Matches("Target:Routine; Command:OnData;[^\r\n]*Result:seen by routines-data", LogText())
    End Sub

    <Fact>
    Public Sub RepeatedRoutineRunsAgainUntilTheRequestIsOldThenAnswers()
        Dim Folder As String = RoutineFolder("routines-repeat")
        ' With repeat set, the request still answers the greeting once, but the log must show the
        ' routine's first command ran at least twice.
        Assert.Equal("cb({""greeted"":true});", Ask("repeat=" & WebUtility.UrlEncode("300|1000") & "&session=&appserver=" & WebUtility.UrlEncode(Folder) & "&cmd1=" & WebUtility.UrlEncode("|Greet")))
        Assert.True(Text.RegularExpressions.Regex.Matches(LogText(), "Result:first from routines-repeat").Count >= 2)
    End Sub

    ' A kept thread's MainClass that was disposed still repeats its routine.
    <Fact>
    Public Sub KeptThreadDisposedStillRepeatsItsRoutine()
        Port()
        ' A MainClass under the thread name KeptRepeat is created and disposed before the request
        ' that names that thread. The repeat must still run the routine at least twice.
        Dim Kept As New MainClass(Frm.HTTPListener, False, "KeptRepeat")
        Kept.Dispose()
        Assert.Equal("cb({""greeted"":true});", Ask("thread=KeptRepeat&repeat=" & WebUtility.UrlEncode("300|1000") & "&session=&appserver=" & WebUtility.UrlEncode(RoutineFolder("routines-kept")) & "&cmd1=" & WebUtility.UrlEncode("|Greet")))
        Assert.True(Text.RegularExpressions.Regex.Matches(LogText(), "Result:first from routines-kept").Count >= 2)
    End Sub

    ' The code retries a failed run for 120 seconds before it gives up.
    <Fact>
    Public Sub MissingRoutineIsRetriedForTheCodesWindowThenAnswersFalse()
        Dim Request = CType(WebRequest.Create("http://localhost:" & Port() & "/app/?callback=cb&session=&appserver=" &
                                              WebUtility.UrlEncode(RoutineFolder("routines-missing")) & "&cmd1=" & WebUtility.UrlEncode("|NoSuchRoutine")), HttpWebRequest)
        ' The timeout is raised to 180 seconds because the server retries for 120 seconds before
        ' answering. HttpWebRequest's default of 100 seconds would end the request first.
        Request.Timeout = 180000
        Using Answer As New StreamReader(Request.GetResponse.GetResponseStream)
            Assert.Equal("cb({""success"":false});", Answer.ReadToEnd)
        End Using
        Assert.Contains("""NoSuchRoutine"" was not found", LogText())
        Assert.Contains("Cannot Connect To The Appserver after 120 Seconds", LogText())
    End Sub
End Class
