' Stand-in for the payment pad library (CCPanPad: CCPanPad, IngenicoBase, CCPanPadException) and
' its token service. The pad is the folder named by VIC_DEVICE_DIR: what the customer does is read
' from ccpanpad.txt there, one "name=value" a line (swipe=, manual=, emv=, pin=, signature=,
' confirm=yes|no, input=, and state=absent or state=disabled for the pad itself); what the pad shows
' is written, one line per call, to ccpanpad-display.txt. No entry for what the pad asks: nobody is
' there, and the pad times out (CCPanPadException). The settings file is an INI file of key=value
' lines (sections and ; or # comments skipped); its DefaultPrompt is the pad's idle screen.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace Global.CCPanPad
    Public Class CCPanPadException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class CCPanPad
        ''' <summary>
        ''' The settings of an INI file, by key (any case); Nothing when the file cannot be read.
        ''' </summary>
        Public Shared Function loadIniFile(FileName As String) As Hashtable
            If Not File.Exists(FileName) Then Return Nothing
            Dim Settings As New Hashtable(StringComparer.OrdinalIgnoreCase)
            For Each Line As String In File.ReadAllLines(FileName)
                Line = Line.Trim
                If Line = "" OrElse Line.StartsWith(";") OrElse Line.StartsWith("#") OrElse Line.StartsWith("[") OrElse Not Line.Contains("=") Then Continue For
                Settings(Line.Substring(0, Line.IndexOf("=")).Trim) = Line.Substring(Line.IndexOf("=") + 1).Trim
            Next
            Return Settings
        End Function

        Public Shared Function connectIngenico(Settings As Hashtable) As IngenicoBase
            Dim Pad As New IngenicoBase(Settings)
            If Pad.Entry("state") = "absent" Then Throw New CCPanPadException("No pan pad connected")
            Return Pad
        End Function
    End Class

    Public Class IngenicoBase
        Private ReadOnly ConnectionID As String = Guid.NewGuid.ToString("N")
        Private DefaultPrompt As String
        Private Connected As Boolean = True

        Friend Sub New(iSettings As Hashtable)
            DefaultPrompt = If(iSettings("DefaultPrompt"), "")
        End Sub

        Private Shared Function PadFile(Name As String) As String
            Dim DeviceDir As String = Environment.GetEnvironmentVariable("VIC_DEVICE_DIR")
            If String.IsNullOrEmpty(DeviceDir) Then DeviceDir = Path.Combine(Path.GetTempPath, "vic-devices")
            Directory.CreateDirectory(DeviceDir)
            Return Path.Combine(DeviceDir, Name)
        End Function

        ''' <summary>
        ''' The customer's entry of this name in ccpanpad.txt, Nothing when there is none.
        ''' </summary>
        Friend Function Entry(Name As String) As String
            If Not File.Exists(PadFile("ccpanpad.txt")) Then Return Nothing
            For Each Line As String In File.ReadAllLines(PadFile("ccpanpad.txt"))
                If Line.StartsWith(Name & "=", StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(Name.Length + 1)
            Next
            Return Nothing
        End Function

        ' Shows the text on the pad, then waits for the customer's entry of this name.
        Private Function Ask(Text As String, Name As String) As String
            Show(Text)
            Dim Answer As String = Entry(Name)
            If IsNothing(Answer) Then Throw New CCPanPadException("Timed out waiting for " & Name)
            Return Answer
        End Function

        Private Sub Show(Text As String)
            If Not Connected Then Throw New CCPanPadException("Pan pad not connected")
            SyncLock GetType(IngenicoBase)
                File.AppendAllText(PadFile("ccpanpad-display.txt"), Text & Environment.NewLine)
            End SyncLock
        End Sub

        Public Function initialize() As Boolean
            Show(DefaultPrompt)
            Return ping()
        End Function

        Public Function isDisabled() As Boolean
            Return Entry("state") = "disabled"
        End Function

        Public Function ping() As Boolean
            Return Connected And Entry("state") <> "absent"
        End Function

        ''' <summary>
        ''' The card's tracks as swiped; with AllowManual, a card number keyed in (manual=) when
        ''' there is no swipe.
        ''' </summary>
        Public Function getTrack(Prompt As String, AllowManual As Boolean) As String
            If AllowManual And IsNothing(Entry("swipe")) And Not IsNothing(Entry("manual")) Then Return Ask(Prompt, "manual")
            Return Ask(Prompt, "swipe")
        End Function

        ''' <summary>
        ''' The card's tracks as swiped for an amount in cents, shown with the prompt.
        ''' </summary>
        Public Function getTrack(Prompt As String, Amount As Integer) As String
            Return Ask(Prompt & " " & (Amount / 100).ToString("0.00"), "swipe")
        End Function

        Public Function getEMV(Prompt As String, Options As Integer) As String
            Return Ask(Prompt, "emv")
        End Function

        ''' <summary>
        ''' The PIN entered, as an ISO 9564 format 0 PIN block (hex) for the account number in
        ''' CardData.
        ''' </summary>
        Public Function getPin(Prompt As String, CardData As String) As String
            Dim Pin As String = Ask(Prompt, "pin")
            Dim Account As String = Regex.Match(If(CardData, ""), "\d{13,19}").Value
            If Account = "" Then Throw New CCPanPadException("No account number for the PIN block")
            Dim PinField As String = ("0" & Pin.Length.ToString("X") & Pin).PadRight(16, "F"c)
            Dim AccountField As String = "0000" & Account.Substring(Account.Length - 13, 12)
            Dim Block As String = ""
            For i = 0 To 15
                Block &= (Convert.ToInt32(PinField(i), 16) Xor Convert.ToInt32(AccountField(i), 16)).ToString("X")
            Next
            Return Block
        End Function

        Public Function getSignature(Prompt As String, CardData As String) As String
            Return Ask(Prompt, "signature")
        End Function

        ''' <summary>
        ''' The token service: "token=<16 digits derived from the data>&data=<the data masked but
        ''' its last four characters>".
        ''' </summary>
        Public Function getToken(Data As String) As String
            Dim Hash() As Byte = SHA256.Create.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Data))
            Dim Token As String = "9"
            For i = 0 To 14
                Token &= (Hash(i) Mod 10).ToString
            Next
            Return "token=" & Token & "&data=" & New String("*"c, Math.Max(Data.Length - 4, 0)) & Data.Substring(Math.Max(Data.Length - 4, 0))
        End Function

        Public Function getConnectionID() As String
            Return ConnectionID
        End Function

        Public Sub sendPrompt(Text As String)
            Show(Text)
        End Sub

        Public Sub disconnect()
            Connected = False
        End Sub

        Public Sub cancel()
            Show(DefaultPrompt)
        End Sub

        Public Function getInput(Prompt As String, Format As String) As String
            Return Ask(Prompt, "input")
        End Function

        Public Function getPanPadVersion() As String
            Return GetType(IngenicoBase).Assembly.GetName.Version.ToString
        End Function

        Public Sub setDefaultPrompt(Text As String)
            DefaultPrompt = Text
            Show(Text)
        End Sub

        Public Function getConfirmation(Prompt As String) As Boolean
            Show(Prompt)
            Return String.Equals(Entry("confirm"), "yes", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
