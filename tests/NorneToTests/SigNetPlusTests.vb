Imports System.Net
Imports System.IO

' The signature pad (TOPAZ) through requests; one form kept alive under thread TZ, as one pad.
Public Class SigNetPlusTests
    Public Sub New()
        ' If windir or LocalAppData is empty, a folder of that name under the device folder is
        ' used, and the folder is made.
        For Each Name As String In {"windir", "LocalAppData"}
            If Environment.GetEnvironmentVariable(Name) = "" Then Environment.SetEnvironmentVariable(Name, Path.Combine(DeviceDir, Name))
            Directory.CreateDirectory(Environment.GetEnvironmentVariable(Name))
        Next
        ' The LCD file is deleted so each test reads only what its own commands drew.
        File.Delete(DeviceFile("topaz-lcd.txt"))
    End Sub

    Private Function DeviceFile(Name As String) As String
        Return Path.Combine(DeviceDir, Name)
    End Function

    Private Function TempFile(Name As String) As String
        ' TempFile reads %temp% at call time.
        Return Path.Combine(Environment.GetEnvironmentVariable("temp"), Name)
    End Function

    ' Runs the commands (after setting the pad up, 640x480, when asked) and answers the last one's result.
    Private Function Topaz(Setup As Boolean, ParamArray Cmds() As String) As String
        ' When Setup is true, LCDREFRESH for 640x480 and SETUPTOPAZTABLET are put before the
        ' test's commands.
        If Setup Then Cmds = {"LCDREFRESH|0|0|0|640|480", "SETUPTOPAZTABLET"}.Concat(Cmds).ToArray
        ' The index from Select numbers the commands from cmd1, each with the TOPAZ| target, all
        ' under thread TZ so the one pad form is reused.
        Ask("thread=TZ" & String.Concat(Cmds.Select(Function(c, i) "&cmd" & (i + 1) & "=" & WebUtility.UrlEncode("TOPAZ|" & c))))
        Dim Log As String = LogText()
        ' The search starts at the last TOPAZ command in the log.
        Dim Last As String = Log.Substring(Log.LastIndexOf("Target:TOPAZ; Command:"))
        ' It takes the text after "Result:" (7 characters) up to the line feed. Trim removes any
        ' CR.
        Return Last.Substring(Last.IndexOf("Result:") + 7).Split(vbLf(0))(0).Trim
    End Function

    Private Function Lcd() As String
        Return File.ReadAllText(DeviceFile("topaz-lcd.txt"))
    End Function

    ' Signs "doc1" on the pad: a stroke in the signing window, then OK.
    Private Function Sign(Guid As String) As String
        Topaz(True, "SIGNDOCUMENT|" & Guid)
        ' The pen file holds a four-point stroke on one line and a single point, 60,420, on the
        ' next.
        File.WriteAllText(DeviceFile("topaz-pen.txt"), "100,200 150,240 220,180 300,230" & vbLf & "60,420" & vbLf)
        ' WAITFOR holds the request for up to its milliseconds until the pen file's input ends it.
        Return Topaz(False, "WAITFOR|60000")
    End Function

    <Fact>
    Public Sub LcdRefreshSyncsThePadSettingsThenAnswersOK()
        File.Delete(Path.Combine(Environment.GetEnvironmentVariable("windir"), "SigPlus.Ini"))
        File.Delete(Path.Combine(Environment.GetEnvironmentVariable("LocalAppData"), "VirtualStore", "Windows", "SigPlus.Ini"))
        ' With both SigPlus.Ini copies gone, the first LCDREFRESH answers Error but writes the
        ' %windir% copy.
        Assert.Equal("Error", Topaz(False, "LCDREFRESH|0|0|0|640|480"))
        Assert.True(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("windir"), "SigPlus.Ini")))
        ' Once the ini is in place, LCDREFRESH answers OK and its rectangle reaches the LCD file.
        Assert.Equal("OK", Topaz(False, "LCDREFRESH|0|0|0|640|480"))
        Assert.Contains("refresh 0 0 0 640 480", Lcd())
        ' An outdated %windir% copy is synced again.
        Dim WinIni As String = Path.Combine(Environment.GetEnvironmentVariable("windir"), "SigPlus.Ini")
        File.WriteAllText(WinIni, "[Tablet]" & vbLf)
        ' The ini is left with a bare section and an old write time.
        File.SetLastWriteTime(WinIni, New DateTime(2020, 1, 1))
        ' That ini is written again, so the call answers Error. The full settings are back,
        ' checked by their SigGemColor57 entry.
        Assert.Equal("Error", Topaz(False, "LCDREFRESH|0|0|0|640|480"))
        Assert.Contains("SigGemColor57", File.ReadAllText(WinIni))
    End Sub

    <Fact>
    Public Sub SetupTopazTabletSetsTheWindows()
        Assert.Equal("OK", Topaz(True))
        ' Setup must set the signing window, drawn as "sigwindow 0 0 1 1".
        Assert.Contains("sigwindow 0 0 1 1", Lcd())
    End Sub

    <Fact>
    Public Sub LoadTextWrapsToThePadWidth()
        ' The text is "word1" to "word60", joined by spaces.
        Dim Words As String = String.Join(" ", Enumerable.Range(1, 60).Select(Function(i) "word" & i))
        Assert.Equal("OK", Topaz(True, "LOADTEXT|WrapTxt|Arial,14,Regular|" & Words, "SIGNDOCUMENT|doc0"))
        ' Each "text" line of the LCD file is split into its space-separated fields.
        Dim Shown = Lcd.Split(vbLf(0)).Where(Function(l) l.StartsWith("text ")).Select(Function(l) l.Split(" "c)).ToList
        ' The words need more than one line.
        Assert.True(Shown.Count > 1)
        ' Each line's fourth field must lie between 1 and 610.
        Assert.All(Shown, Sub(t) Assert.InRange(CInt(t(3)), 1, 610))
        ' From the fifth field on, the lines put back together must give every word in order, so
        ' the wrap drops or repeats none.
        Assert.Equal(Words, String.Join(" ", Shown.Select(Function(t) String.Join(" ", t.Skip(4)))))
        Assert.Contains("misc\pagedn.bmp", Lcd())
        ' A first word wider than the line, and a tag with no closing bracket, are shown too.
        File.Delete(DeviceFile("topaz-lcd.txt"))
        ' A run of 60 W's is wider than any line, and "<signaturecapture" has no closing bracket.
        ' Both must still be shown.
        Assert.Equal("OK", Topaz(True, "LOADTEXT|WrapTxt|Arial,14,Regular|" & New String("W"c, 60) & " and <signaturecapture the rest", "SIGNDOCUMENT|doc0"))
        ' The unclosed tag and the words after it are shown as written.
        Assert.Contains(" and <signaturecapture the rest" & vbLf, Lcd())
    End Sub

    <Fact>
    Public Sub SignDocumentShowsTheSigningScreen()
        ' The third field is the signer's name.
        Assert.Equal("OK", Topaz(True, "SIGNDOCUMENT|doc0|Pat Doe"))
        ' The signing screen shows misc\signhere.bmp and the name, and adds hotspot 2.
        Assert.Contains("misc\signhere.bmp", Lcd())
        Assert.Contains("Pat Doe", Lcd())
        Assert.Contains("hotspot 2 0 355 125 125", Lcd())
    End Sub

    <Fact>
    Public Sub PenAndOkEndTheWaitWithTheSignatureSaved()
        ' Signing answers DocWasSigned.
        Assert.Equal("DocWasSigned", Sign("doc1"))
        ' The signature is saved in %temp% as doc1.sig, with a doc1.jpg picture.
        Assert.True(File.Exists(TempFile("doc1.sig")))
        Assert.True(File.Exists(TempFile("doc1.jpg")))
    End Sub

    <Fact>
    Public Sub BoundSignatureVerifiesOnlyAgainstItsDocument()
        File.WriteAllText(TempFile("contract.pdf"), "contract v1")
        File.WriteAllText(TempFile("other.pdf"), "other")
        Sign("doc2")
        ' BINDDOCSIG binds the doc2 signature to contract.pdf in %temp%.
        Assert.Equal("OK", Topaz(False, "BINDDOCSIG|contract.pdf|doc2"))
        ' VERIFYSIG with ExportSignature answers OK and writes doc2.sig.jpg.
        Assert.Equal("OK", Topaz(False, "VERIFYSIG|contract.pdf|doc2.sig|ExportSignature"))
        Assert.True(File.Exists(TempFile("doc2.sig.jpg")))
        ' The same signature against another file is invalid.
        Assert.Equal("Signature File is Invalid For Document.", Topaz(False, "VERIFYSIG|other.pdf|doc2.sig|ExportSignature"))
        ' A bind that fails (no document) keeps the signature; an edited document no longer verifies.
        Assert.Equal("(6-0002)", Topaz(False, "BINDDOCSIG|missing.pdf|doc2"))
        Assert.Equal("OK", Topaz(False, "VERIFYSIG|contract.pdf|doc2.sig|ExportSignature"))
        ' Changing the contract's content after the bind makes the signature invalid for it.
        File.WriteAllText(TempFile("contract.pdf"), "contract v2")
        Assert.Equal("Signature File is Invalid For Document.", Topaz(False, "VERIFYSIG|contract.pdf|doc2.sig|ExportSignature"))
    End Sub

    ' The log box scrolls while the pad's form is loaded: a signature still ends the wait.
    <Fact>
    Public Sub SignatureEndsTheWaitOnceTheLogScrolls()
        For i As Integer = 1 To 60
            ' Sixty log lines are written so the log box has to scroll while the pad form is
            ' loaded.
            Ask("cmd1=" & WebUtility.UrlEncode("ERRORMESSAGE|LOGONLY|filling the log " & i))
        Next
        Assert.Equal("DocWasSigned", Sign("doc4"))
    End Sub

    ' Without thread= the form goes with the request; the program goes on.
    <Fact>
    Public Sub PadCommandWithoutAThreadIsAnsweredAndTheProgramGoesOn()
        ' Without thread=, the pad form goes with this request, which is still answered.
        Assert.Equal("cb({""success"":true});", Ask("cmd1=" & WebUtility.UrlEncode("TOPAZ|SETUPTOPAZTABLET")))
        ' Two seconds pass before a plain request is sent, which must be answered too, so the
        ' program is still running.
        Threading.Thread.Sleep(2000)
        Assert.Equal("cb({""success"":true});", Ask(""))
    End Sub

    <Fact>
    Public Sub WaitForWithNobodySigningIsCancel()
        ' With no pen file nobody signs, so the 21000 ms wait runs out, answers Cancel, and shows
        ' misc\timeout.bmp.
        File.Delete(DeviceFile("topaz-pen.txt"))
        Assert.Equal("Cancel", Topaz(True, "SIGNDOCUMENT|doc3", "WAITFOR|21000"))
        Assert.Contains("misc\timeout.bmp", Lcd())
    End Sub
End Class
