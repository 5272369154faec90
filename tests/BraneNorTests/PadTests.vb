Imports System.IO
Imports System.Net

' The PIN pad plug-in (BRANENOR) through requests; the pad is the IPADLib stand-in.
Public Class PadTests
    ' Opens the pad and runs the command in one request, on a thread of its own so that no plug-in
    ' another request has not yet let go of is shared; returns the command's result once logged.
    Private Function Run(Cmd As String, Optional More As String = "") As String
        ' Name is the log marker for this command, e.g. "; Command:SN; " for "BRANENOR|SN". Before
        ' is one more than the number of times that marker is already logged, so the wait below
        ' sees only an entry added by this call and not one left by an earlier test.
        Dim Name As String = "; Command:" & Cmd.Split("|"c)(1) & "; "
        Port()
        Dim Before As Integer = Split(LogText(), Name).Length
        ' cmd1 opens the plug-in named before the bar (e.g. "CC_MAGTEKIPAD|OPEN" for
        ' "CC_MAGTEKIPAD|REQUESTCARD|5|1|0") and cmd2 runs the command. More appends extra
        ' parameters such as a cmd3. The fresh GUID gives each call a thread name no other request
        ' uses.
        Ask("cmd1=" & WebUtility.UrlEncode(Cmd.Split("|"c)(0) & "|OPEN") & "&cmd2=" & WebUtility.UrlEncode(Cmd) & More & "&thread=" & Guid.NewGuid.ToString("N"))
        ' Up to 50 polls 100 ms apart, about five seconds. If no new entry appears, the loop still
        ' ends and LastResult reads whatever is logged.
        For i As Integer = 1 To 50
            If Split(LogText(), Name).Length > Before Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return LastResult(Cmd.Split("|"c)(1))
    End Function

    ''' <summary>
    ''' With no arguments this writes an empty ipad.txt. Deleting the display file means Shown sees
    ''' only what this test's commands displayed.
    ''' </summary>
    Private Sub Pad(ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(DeviceDir(), "ipad.txt"), Lines)
        File.Delete(Path.Combine(DeviceDir(), "ipad-display.txt"))
    End Sub

    Private Function Shown() As String
        Return File.ReadAllText(Path.Combine(DeviceDir(), "ipad-display.txt"))
    End Function

    <Fact>
    Public Sub OpenConnectsThePad()
        Pad()
        Assert.Equal("0", Run("BRANENOR|OPEN"))
    End Sub

    <Fact>
    Public Sub SerialVersionAndConfigComeFromThePad()
        Pad("serial=B123", "version=2.1", "config=1F")
        Assert.Equal("B123", Run("BRANENOR|SN"))
        Assert.Equal("2.1", Run("BRANENOR|VERSION"))
        Assert.Equal("1F", Run("BRANENOR|GETDEVICECONFIG"))
    End Sub

    <Fact>
    Public Sub DeviceStateIsIdle()
        Pad()
        Assert.Equal("0", Run("BRANENOR|GETDEVICESTATE"))
    End Sub

    <Fact>
    Public Sub DisplayShowsTheMessage()
        Pad()
        Assert.Equal("0", Run("BRANENOR|DISPLAY|1|7"))
        Assert.Contains("DISPLAY 1 7", Shown())
    End Sub

    <Fact>
    Public Sub SwipedCardGivesHexAndTracks()
        Pad("ksn=0A0B", "swipe=%B4111^DOE/J^2512?|;4111=2512?|")
        Dim Result As String = Run("CC_MAGTEKIPAD|REQUESTCARD|5|1|0")
        Assert.StartsWith("0" & vbTab & "&CardStatus=Success&CardType=Financial&", Result)
        ' EncTrack2 is the upper-case hex of the bytes of the track 2 text ";4111=2512?", where
        ' ';' gives 3B. Track 3 is empty with status 1 because the swipe line's third field is
        ' empty.
        Assert.Contains("&EncTrack2=3B343131313D323531323F&", Result)
        Assert.Contains("&KSN=0A0B&KSNStatus=0&", Result)
        Assert.EndsWith("&Track1=%B4111^DOE/J^2512?&Track1Status=0&Track2=;4111=2512?&Track2Status=0&Track3=&Track3Status=1", Result)
    End Sub

    <Fact>
    Public Sub CardRequestWithNobodyTimesOut()
        Pad()
        ' With no swipe line in the pad file, the request times out and the result is "1", a tab,
        ' then "1".
        Assert.Equal("1" & vbTab & "1", Run("BRANENOR|REQUESTCARD|1|1|0"))
    End Sub

    <Fact>
    Public Sub KeyedPinEndsThePinRequest()
        Pad("pin=1234")
        Assert.Equal("0" & vbTab, Run("BRANENOR|REQUESTPINSTR|3|0|4|6|0|0"))
    End Sub

    <Fact>
    Public Sub ManualCardDataTakesTwoOrThreeParameters()
        ' The two manual lines are taken in order: the first by the two-parameter call, the second
        ' by the three-parameter call. Shown then confirms that the three-parameter form reached
        ' the display.
        Pad("manual=4111111111111111=2512", "manual=5500=2601")
        Assert.Contains("&CardType=Manual&", Run("BRANENOR|REQUESTMANUALCARDDATA|3|2"))
        Assert.Contains("&Track2=5500=2601&", Run("BRANENOR|REQUESTMANUALCARDDATA|3|2|1"))
        Assert.Contains("REQUESTMANUALCARDDATA 3 2 1", Shown())
    End Sub

    <Fact>
    Public Sub NegativeAmountIsSentAsSignAndMagnitude()
        Pad()
        Assert.Equal("0", Run("BRANENOR|SENDAMOUNT|-12.50"))
        ' -12.50 reaches the pad as sign flag 1 and magnitude 12.5.
        Assert.Contains("SENDAMOUNT 1 12.5", Shown())
    End Sub

    <Fact>
    Public Sub CancelAnswersAtOnce()
        Pad()
        Assert.Equal("0", Run("BRANENOR|CANCELOPERATION"))
    End Sub

    <Fact>
    Public Sub ClosedPadRefusesCommands()
        Pad()
        ' cmd3 runs after CLOSE in the same request. Run looks up only CLOSE's result, so
        ' VERSION's result is read from the log directly.
        Assert.Equal("0", Run("BRANENOR|CLOSE", "&cmd3=" & WebUtility.UrlEncode("BRANENOR|VERSION")))
        Assert.Equal("IPAD not connected", LastResult("VERSION"))
    End Sub
End Class
