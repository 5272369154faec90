Imports System.Net

' The command engine (CmdsClass) as a request reaches it.
Public Class EngineTests
    <Fact>
    Public Sub LogOnlyErrorMessageIsLogged()
        ' ERRORMESSAGE|LOGONLY writes its third field to the window's log. No command here sets an
        ' answer, so the request gets the default success object wrapped in the callback name cb.
        Assert.Equal("cb({""success"":true});", Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|engine says hello")))
        Assert.Contains("engine says hello", LogText())
    End Sub

    <Fact>
    Public Sub ResultMatchingAJumpRunsTheOtherGroup()
        ' jump1 "=|go|Other" compares the last result with "go". LOGONLY answers "go" here, so the
        ' engine runs group Other, whose FinalResponse sets the answer with its <ajaxcallback>
        ' replaced by cb.
        Dim Answer As String = Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|go") & "&jump1=" & WebUtility.UrlEncode("=|go|Other") &
                                   "&cmd2=" & WebUtility.UrlEncode("Other:FinalResponse|JSON|<ajaxcallback>({""jumped"":true});"))
        Assert.Equal("cb({""jumped"":true});", Answer)
    End Sub

    <Fact>
    Public Sub ResultNotMatchingAJumpLeavesTheOtherGroup()
        ' This is the same request as above, but LOGONLY answers "stay" and the jump does not
        ' match. cmd2 belongs to group Other, so it is skipped and the default answer stands.
        Dim Answer As String = Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|stay") & "&jump1=" & WebUtility.UrlEncode("=|go|Other") &
                                   "&cmd2=" & WebUtility.UrlEncode("Other:FinalResponse|JSON|<ajaxcallback>({""jumped"":true});"))
        Assert.Equal("cb({""success"":true});", Answer)
    End Sub

    ' The answers built without running the commands: a request that fails, and cmd=result pairs.
    <Fact>
    Public Sub AnswersBuiltWithoutRunningTheCommandsReachThePage()
        ' A command with no "|" fields fails inside the engine, and the exception's message comes
        ' back as an error object inside the callback.
        Assert.Equal("cb({""error"":""Index was outside the bounds of the array.""});", Ask("cmd1=ERRORMESSAGE"))
        Try
            ' With raiseeventonbrowser=1 the answer is the cmd=result pairs joined by commas
            ' instead of the callback.
            Assert.Equal("LOGONLY=alpha,LOGONLY=beta", Ask("raiseeventonbrowser=1&cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|alpha") &
                                                           "&cmd2=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|beta")))
            ' A command of a group that did not run has no result.
            Assert.Equal("LOGONLY=alpha", Ask("raiseeventonbrowser=1&cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|alpha") &
                                              "&cmd2=" & WebUtility.UrlEncode("Other:ERRORMESSAGE|LOGONLY|beta")))
        Finally
            ' RaiseEventOnBrowser is shared program state, so it is reset here to keep later tests
            ' getting callback answers.
            RaiseEventOnBrowser = False
        End Try
    End Sub

    <Fact>
    Public Sub BundleRunsTheCommandsOfItsGroup()
        ' CMDBUNDLE names group Bundled, so cmd2, prefixed "Bundled:", runs through the bundle.
        ' The log line shows that it ran.
        Ask("cmd1=" & WebUtility.UrlEncode("TCPUDP|CMDBUNDLE|Bundled|T9") & "&cmd2=" & WebUtility.UrlEncode("Bundled:ERRORMESSAGE|LOGONLY|from the bundle"))
        Assert.Contains("from the bundle", LogText())
    End Sub
End Class
