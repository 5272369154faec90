' CARDCONNECT (OBMELIA_CardConnect) as a request reaches it; the customer's actions are in the pad
' file ccpanpad.txt, what the pad shows in ccpanpad-display.txt.
Public Class CardConnectTests
    Private ReadOnly IniFile As String = Path.Combine(DeviceDir(), "cardconnect.ini")

    Public Sub New()
        File.WriteAllText(IniFile, "[pad]" & vbLf & "; the idle screen" & vbLf & "DefaultPrompt = Welcome to the shop" & vbLf)
    End Sub

    ' Runs the commands after LOADINIFILE and CONNECT in one request, the pad file holding Pad.
    Private Sub Run(Pad As String, ParamArray Commands() As String)
        File.WriteAllText(Path.Combine(DeviceDir(), "ccpanpad.txt"), Pad)
        Dim Query As String = "cmd1=" & WebUtility.UrlEncode("CARDCONNECT|LOADINIFILE|" & IniFile) & "&cmd2=" & WebUtility.UrlEncode("CARDCONNECT|CONNECT")
        For i = 0 To Commands.Length - 1
            Query &= "&cmd" & (i + 3) & "=" & WebUtility.UrlEncode(Commands(i))
        Next
        Ask(Query)
    End Sub

    ' The result the log shows for the last run of this command.
    Private Function Result(Cmd As String) As String
        Dim Found As MatchCollection = Regex.Matches(LogText(), "Target:CARDCONNECT; Command:" & Cmd & "; Command Elapsed Time: [^;]*; Result:([^\r\n]*)")
        Return Found(Found.Count - 1).Groups(1).Value
    End Function

    Private Function Shown() As String
        Dim Lines() As String = File.ReadAllLines(Path.Combine(DeviceDir(), "ccpanpad-display.txt"))
        Return Lines(Lines.Length - 1)
    End Function

    <Fact>
    Public Sub LoadIniFileAndConnectAnswerOK()
        Run("")
        Assert.Equal("OK", Result("LOADINIFILE"))
        Assert.Equal("OK", Result("CONNECT"))
    End Sub

    <Fact>
    Public Sub ConnectWithoutLoadIniFileIsAnError()
        ' A thread of its own, so that no pad object of an earlier request is found.
        Ask("thread=NoSettings&cmd1=" & WebUtility.UrlEncode("CARDCONNECT|CONNECT"))
        Assert.Equal("Error", Result("CONNECT"))
    End Sub

    <Fact>
    Public Sub InitializeShowsTheDefaultPromptOfTheSettings()
        Run("", "CARDCONNECT|INITIALIZE")
        Assert.Equal("OK", Result("INITIALIZE"))
        Assert.Equal("Welcome to the shop", Shown())
    End Sub

    <Fact>
    Public Sub PingFindsThePad()
        Run("", "CARDCONNECT|PING")
        Assert.Equal("true", Result("PING"))
    End Sub

    <Fact>
    Public Sub GetTrackGivesTheSwipe()
        Run("swipe=;4111111111111111=2512101?", "CARDCONNECT|GETTRACK|Swipe card|false")
        Assert.Equal("GetTrack" & Chr(7) & ";4111111111111111=2512101?", Result("GETTRACK"))
        Assert.Equal("Swipe card", Shown())
    End Sub

    <Fact>
    Public Sub GetTokenManualGivesATokenOfTheKeyedCard()
        Run("manual=4012888888881881", "CARDCONNECT|GETTOKEN|GETTRACK|MANUAL|Key card|true")
        Assert.Matches("^GetToken" & Chr(7) & "token=9\d{15}&data=\*{12}1881" & vbTab & "GetTrack=4012888888881881$", Result("GETTOKEN"))
    End Sub

    <Fact>
    Public Sub GetPinGivesThePinBlock()
        Run("pin=1234", "CARDCONNECT|GETPIN|Enter PIN|4111111111111111")
        Assert.Equal("GetPin" & Chr(7) & "041225EEEEEEEEEE", Result("GETPIN"))
    End Sub

    <Fact>
    Public Sub GetSignatureGivesTheSignature()
        Run("signature=10,10;20,25;30,12", "CARDCONNECT|GETSIGNATURE|Sign here|4111111111111111")
        Assert.Equal("GETSIGNATURE" & Chr(7) & "10,10;20,25;30,12", Result("GETSIGNATURE"))
    End Sub

    <Fact>
    Public Sub GetConfirmationIsTrueWhenTheCustomerSaysYes()
        Run("confirm=yes", "CARDCONNECT|GETCONFIRMATION|Pay 12.50?")
        Assert.Equal("true", Result("GETCONFIRMATION"))
    End Sub

    <Fact>
    Public Sub SendPromptShowsTheText()
        Run("", "CARDCONNECT|SENDPROMPT|Please wait")
        Assert.Equal("OK", Result("SENDPROMPT"))
        Assert.Equal("Please wait", Shown())
    End Sub

    <Fact>
    Public Sub CancelGoesBackToTheDefaultPrompt()
        Run("", "CARDCONNECT|SENDPROMPT|Please wait", "CARDCONNECT|CANCEL")
        Assert.Equal("OK", Result("CANCEL"))
        Assert.Equal("Welcome to the shop", Shown())
    End Sub

    <Fact>
    Public Sub DisconnectLeavesThePadUnreachable()
        Run("", "CARDCONNECT|DISCONNECT", "CARDCONNECT|PING")
        Assert.Equal("OK", Result("DISCONNECT"))
        Assert.Equal("false", Result("PING"))
    End Sub
End Class
