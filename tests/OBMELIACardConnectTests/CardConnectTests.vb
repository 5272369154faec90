' CARDCONNECT (OBMELIA_CardConnect) as a request reaches it; the customer's actions are in the pad
' file ccpanpad.txt, what the pad shows in ccpanpad-display.txt.
Public Class CardConnectTests
    Private ReadOnly IniFile As String = Path.Combine(DeviceDir(), "cardconnect.ini")

    Public Sub New()
        ' The ini has a [pad] section, a ";" comment line, and DefaultPrompt with spaces around
        ' "=". The prompt that comes back is "Welcome to the shop", without those spaces.
        File.WriteAllText(IniFile, "[pad]" & vbLf & "; the idle screen" & vbLf & "DefaultPrompt = Welcome to the shop" & vbLf)
    End Sub

    ''' <summary>
    ''' Runs is Shared, so it keeps counting across the test instances and each request gets a new
    ''' thread name.
    ''' </summary>
    Private Shared Runs As Integer

    ' Runs the commands after LOADINIFILE and CONNECT in one request, the pad file holding Pad.
    Private Sub Run(Pad As String, ParamArray Commands() As String)
        ' The pad file takes the customer's input as name=value, such as "swipe=..." or "pin=...".
        ' An empty string means no input.
        File.WriteAllText(Path.Combine(DeviceDir(), "ccpanpad.txt"), Pad)
        ' LOADINIFILE and CONNECT take cmd1 and cmd2, so the test's commands are numbered from
        ' cmd3.
        Dim Query As String = "cmd1=" & WebUtility.UrlEncode("CARDCONNECT|LOADINIFILE|" & IniFile) & "&cmd2=" & WebUtility.UrlEncode("CARDCONNECT|CONNECT")
        For i = 0 To Commands.Length - 1
            Query &= "&cmd" & (i + 3) & "=" & WebUtility.UrlEncode(Commands(i))
        Next
        ' The wait is for the test's commands plus the two set-up commands.
        AskAndWait(Query, Commands.Length + 2)
    End Sub

    ' Each request runs under a thread of its own: a plug-in object of an earlier request that is
    ' not yet disposed is then not found (its disposal would disconnect the pad). The log is
    ' written on the window's thread, so this waits for the request's lines.
    Private Sub AskAndWait(Query As String, Count As Integer)
        Port() 'The window, and its log, are made with the listener.
        Runs += 1
        ' The CARDCONNECT lines already in the log are added in. With 10 there and one command in
        ' Run, the wait is until 13.
        Count += Regex.Matches(LogText(), "Target:CARDCONNECT; Command:").Count
        Ask("thread=CardConnect" & Runs & "&" & Query)
        Dim Watch As Stopwatch = Stopwatch.StartNew
        ' The loop gives up after 5 seconds without failing; the test's own asserts then report a
        ' missing result.
        Do While Regex.Matches(LogText(), "Target:CARDCONNECT; Command:").Count < Count And Watch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Function Shown() As String
        Dim Lines() As String = File.ReadAllLines(Path.Combine(DeviceDir(), "ccpanpad-display.txt"))
        ' Only the display file's last line, what the pad shows now, is returned.
        Return Lines(Lines.Length - 1)
    End Function

    <Fact>
    Public Sub LoadIniFileAndConnectAnswerOK()
        Run("")
        Assert.Equal("OK", LastResult("LOADINIFILE"))
        Assert.Equal("OK", LastResult("CONNECT"))
    End Sub

    <Fact>
    Public Sub ConnectWithoutLoadIniFileIsAnError()
        ' CONNECT alone, with no LOADINIFILE first, answers Error.
        AskAndWait("cmd1=" & WebUtility.UrlEncode("CARDCONNECT|CONNECT"), 1)
        Assert.Equal("Error", LastResult("CONNECT"))
    End Sub

    <Fact>
    Public Sub InitializeShowsTheDefaultPromptOfTheSettings()
        Run("", "CARDCONNECT|INITIALIZE")
        Assert.Equal("OK", LastResult("INITIALIZE"))
        ' INITIALIZE shows the ini's DefaultPrompt.
        Assert.Equal("Welcome to the shop", Shown())
    End Sub

    <Fact>
    Public Sub PingFindsThePad()
        Run("", "CARDCONNECT|PING")
        ' After CONNECT, PING answers "true".
        Assert.Equal("true", LastResult("PING"))
    End Sub

    <Fact>
    Public Sub GetTrackGivesTheSwipe()
        Run("swipe=;4111111111111111=2512101?", "CARDCONNECT|GETTRACK|Swipe card|false")
        ' The answer is the command name, Chr(7), then the track exactly as the pad file gave it.
        ' The prompt stays on the display.
        Assert.Equal("GetTrack" & Chr(7) & ";4111111111111111=2512101?", LastResult("GETTRACK"))
        Assert.Equal("Swipe card", Shown())
    End Sub

    <Fact>
    Public Sub GetTokenManualGivesATokenOfTheKeyedCard()
        Run("manual=4012888888881881", "CARDCONNECT|GETTOKEN|GETTRACK|MANUAL|Key card|true")
        ' The token is 9 followed by 15 digits. The data field is 12 asterisks and the card's last
        ' four digits, and the keyed number follows a tab.
        Assert.Matches("^GetToken" & Chr(7) & "token=9\d{15}&data=\*{12}1881" & vbTab & "GetTrack=4012888888881881$", LastResult("GETTOKEN"))
    End Sub

    <Fact>
    Public Sub GetPinGivesThePinBlock()
        Run("pin=1234", "CARDCONNECT|GETPIN|Enter PIN|4111111111111111")
        ' The answer is "GetPin", Chr(7), then the block taken whole from the card number and the
        ' keyed pin.
        Assert.Equal("GetPin" & Chr(7) & "041225EEEEEEEEEE", LastResult("GETPIN"))
    End Sub

    <Fact>
    Public Sub GetSignatureGivesTheSignature()
        Run("signature=10,10;20,25;30,12", "CARDCONNECT|GETSIGNATURE|Sign here|4111111111111111")
        ' The points come back as the pad file gave them, after the upper-case GETSIGNATURE name.
        Assert.Equal("GETSIGNATURE" & Chr(7) & "10,10;20,25;30,12", LastResult("GETSIGNATURE"))
    End Sub

    <Fact>
    Public Sub GetConfirmationIsTrueWhenTheCustomerSaysYes()
        Run("confirm=yes", "CARDCONNECT|GETCONFIRMATION|Pay 12.50?")
        ' A "yes" in the pad file gives "true".
        Assert.Equal("true", LastResult("GETCONFIRMATION"))
    End Sub

    <Fact>
    Public Sub GetConfirmationIsFalseWhenTheCustomerSaysNoAndAnErrorWithoutAPad()
        Run("confirm=no", "CARDCONNECT|GETCONFIRMATION|Pay 12.50?")
        Assert.Equal("false", LastResult("GETCONFIRMATION"))
        ' This request has no LOADINIFILE or CONNECT and runs under a new thread, so there is no
        ' pad and GETCONFIRMATION answers Error.
        AskAndWait("cmd1=" & WebUtility.UrlEncode("CARDCONNECT|GETCONFIRMATION|Pay 12.50?"), 1)
        Assert.Equal("Error", LastResult("GETCONFIRMATION"))
    End Sub

    <Fact>
    Public Sub SendPromptShowsTheText()
        Run("", "CARDCONNECT|SENDPROMPT|Please wait")
        Assert.Equal("OK", LastResult("SENDPROMPT"))
        Assert.Equal("Please wait", Shown())
    End Sub

    <Fact>
    Public Sub CancelGoesBackToTheDefaultPrompt()
        ' CANCEL after a prompt answers OK and puts the ini's DefaultPrompt back.
        Run("", "CARDCONNECT|SENDPROMPT|Please wait", "CARDCONNECT|CANCEL")
        Assert.Equal("OK", LastResult("CANCEL"))
        Assert.Equal("Welcome to the shop", Shown())
    End Sub

    <Fact>
    Public Sub DisconnectLeavesThePadUnreachable()
        ' After DISCONNECT in the same request, PING answers "false".
        Run("", "CARDCONNECT|DISCONNECT", "CARDCONNECT|PING")
        Assert.Equal("OK", LastResult("DISCONNECT"))
        Assert.Equal("false", LastResult("PING"))
    End Sub
End Class
