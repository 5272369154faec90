Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports NAudio.Utils
Imports NAudio.Wave

' The FILES plug-in (TalteVio.Documents) as requests reach it; its device files are in DeviceDir().
Public Class DocumentsTests
    Private Shared Function Run(ParamArray Cmds As String()) As String
        DeviceDir()
        Dim Query As String = ""
        For i As Integer = 0 To Cmds.Length - 1
            Query &= "&cmd" & (i + 1) & "=" & WebUtility.UrlEncode(WebUtility.UrlEncode(Cmds(i)))
        Next
        Return Ask(Query.Substring(1))
    End Function

    ' A command with a blob for its first parameter (pOrder Blob), run by MainClass as a request
    ' runs it; the request's parameter table comes back.
    Private Shared Function RunWithBlob(Command As String, Blob As Byte(), BlobOrder As Integer) As DataTable
        DeviceDir()
        Port()
        Dim Request As New MainClass(Frm.HTTPListener, False, "")
        Request.URLtoCMDorSetting("cmd1", Command)
        Request.vbParamsTable.Select("pOrder = " & BlobOrder)(0)("VarBlob") = Blob
        Request.Cmd.ProcessCmds("Main", Request.vbvicCmdsDataSet, Request.ToString)
        Return Request.vbParamsTable
    End Function

    Private Shared Function Folder() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath, "talteviotests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    Private Shared Function DeviceFile(Name As String) As String
        Return Path.Combine(DeviceDir(), Name)
    End Function

    Private Shared Function Wav() As Byte()
        Dim Stream As New MemoryStream
        Using Writer As New WaveFileWriter(New IgnoreDisposeStream(Stream), New WaveFormat(8000, 16, 1))
            Writer.Write(New Byte(3199) {}, 0, 3200)
        End Using
        Return Stream.ToArray
    End Function

    Private Shared Function PlayedSamples() As Long
        For i As Integer = 1 To 100
            Threading.Thread.Sleep(100)
            Try
                Using Reader As New WaveFileReader(DeviceFile("sound.wav"))
                    If Reader.SampleCount > 0 Then Return Reader.SampleCount
                End Using
            Catch ex As Exception
            End Try
        Next
        Return 0
    End Function

    <Fact>
    Public Sub ExportedBlobImportsBackIntoTheDataset()
        Dim Dir As String = Folder()
        RunWithBlob("FILES|EXPORT|C:\docs\card.bin|" & Dir & "||", {1, 2, 3}, 4)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, File.ReadAllBytes(Path.Combine(Dir, "card.bin")))
        Dim Params As DataTable = RunWithBlob("FILES|IMPORT|card.bin|" & Dir & "|no||", Nothing, 5)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, Params.Select("pOrder = 5")(0)("VarBlob"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheFile()
        Dim Name As String = Path.Combine(Folder(), "old.txt")
        File.WriteAllText(Name, "x")
        Run("FILES|DELETE|" & Name)
        Assert.False(File.Exists(Name))
    End Sub

    <Fact>
    Public Sub PauseWaitsTheSeconds()
        Dim Started As DateTime = Now
        Run("FILES|PAUSE|1")
        Assert.True(Now.Subtract(Started).TotalSeconds >= 1)
    End Sub

    ' Paper comes from the PDF's MediaBox (in 1/72 inch); the printer is the machine's default one.
    ' The path has a two-character root before its first backslash, as GetLongFilename reads it
    ' ("\." under Mono, for a drive letter). Answers what the printer file holds.
    Private Shared Function PrintPdf(MediaBox As String) As String
        Dim Name As String = Path.Combine(Folder(), "doc.pdf")
        File.WriteAllText(Name, "%PDF-1.4" & vbLf & "<< /Type /Page /MediaBox [0 0 " & MediaBox & "] >>" & vbLf)
        Run("FILES|PRINT||\." & Name.Replace("/", "\") & "|")
        Return File.ReadAllText(DeviceFile("printer-" & New Drawing.Printing.PrinterSettings().PrinterName & ".prn"))
    End Function

    ' Letter: 850x1100 hundredths of an inch.
    <Fact>
    Public Sub PrintPdfSendsItToThePrinter()
        Assert.Contains("PdfPrint paper=850x1100 landscape=False scale=Shrink" & vbLf & "%PDF-1.4" & vbLf & "<< /Type /Page /MediaBox [0 0 612 792]", PrintPdf("612 792"))
    End Sub

    ' Wider than high: the closest of the printer's paper sizes (its PPD, A4 first), turned.
    <Fact>
    Public Sub PrintLandscapePdfTurnsThePaper()
        Assert.Contains("paper=850x1100 landscape=True scale=Shrink" & vbLf & "%PDF-1.4" & vbLf & "<< /Type /Page /MediaBox [0 0 792 612]", PrintPdf("792 612"))
    End Sub

    ' A MediaBox that no line shows (kept in a compressed object stream): the printer's default paper.
    <Fact>
    Public Sub PrintPdfWithoutAMediaBoxLineTakesTheDefaultPaper()
        Dim Name As String = Path.Combine(Folder(), "packed.pdf")
        File.WriteAllText(Name, "%PDF-1.5" & vbLf & "<< /Type /ObjStm /N 1 /Filter /FlateDecode >>" & vbLf)
        Run("FILES|PRINT||\." & Name.Replace("/", "\") & "|")
        Dim Printer As New Drawing.Printing.PrinterSettings
        Dim Paper As Drawing.Printing.PaperSize = Printer.DefaultPageSettings.PaperSize
        Assert.Contains("PdfPrint paper=" & Paper.Width & "x" & Paper.Height & " landscape=False scale=Shrink" & vbLf & "%PDF-1.5" & vbLf & "<< /Type /ObjStm", File.ReadAllText(DeviceFile("printer-" & Printer.PrinterName & ".prn")))
    End Sub

    ' Without the registry key HKLM\Software\Classes\.pdf\OpenWithList the file still goes to the shell.
    <Fact>
    Public Sub OpenHandsTheFileToTheShell()
        Dim Name As String = Path.Combine(Folder(), "note.txt")
        File.WriteAllText(Name, "x")
        Run("FILES|OPEN|" & Name)
        Assert.Contains("Filename Command Issued (Exe or File):" & Name, LogText())
    End Sub

    <Fact>
    Public Sub RawPrintSendsTheBytes()
        File.Delete(DeviceFile("printer-RawTest.prn"))
        Run("FILES|RAWPRINT|RawTest|72,105,10")
        Assert.Equal("Hi" & vbLf, File.ReadAllText(DeviceFile("printer-RawTest.prn")))
    End Sub

    <Fact>
    Public Sub ZebraEncodesTheTracks()
        Run("FILES|ZEBRA|ZebraTest|%b12345^card?" & vbBack & vbBack & ";777?")
        Assert.Contains("ZebraTest|5|%B12345^CARD?||;777?", File.ReadAllText(DeviceFile("zebra.txt")))
        Run("FILES|ZEBRA|ZebraTest|%b1^one?")
        Assert.Contains("ZebraTest|1|%B1^ONE?||", File.ReadAllText(DeviceFile("zebra.txt")))
    End Sub

    <Fact>
    Public Sub IdpEncodesTheTracks()
        Run("FILES|IDP|SMART|%B999^IDP?" & vbBack & ";999?" & vbBack & "")
        Assert.Equal({"%B999^IDP?", ";999?", ""}, File.ReadAllLines(DeviceFile("idp.txt")))
        ' No encoder attached (no device folder): the step that failed is the answer.
        Dim Dir As String = DeviceDir()
        Environment.SetEnvironmentVariable("VIC_DEVICE_DIR", Path.Combine(Dir, "absent"))
        Try
            Ask("cmd1=" & WebUtility.UrlEncode(WebUtility.UrlEncode("FILES|IDP|SMART|;1?")))
        Finally
            Environment.SetEnvironmentVariable("VIC_DEVICE_DIR", Dir)
        End Try
        Assert.Equal("Error: 80000001", LastResult("IDP"))
    End Sub

    <Fact>
    Public Sub PlaySoundBlobAndFileReachTheSpeaker()
        File.Delete(DeviceFile("sound.wav"))
        RunWithBlob("FILES|PLAYSND|", Wav(), 1)
        Assert.Equal(1600, PlayedSamples())
        Dim Name As String = Path.Combine(Folder(), "ding.wav")
        File.WriteAllBytes(Name, Wav())
        File.Delete(DeviceFile("sound.wav"))
        Run("FILES|PLAYSNDFILE|" & Name)
        Assert.Equal(1600, PlayedSamples())
    End Sub

    ' From a clean start: an empty store of its own, where no source is registered (Mono's local
    ' event log store cannot read back an entry of several lines, which other tests log).
    <Fact>
    Public Sub EventLogOfThePeriodGoesToTheTempFile()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder())
        Dim Marker As String = Guid.NewGuid.ToString("N")
        Run("ERRORMESSAGE|LOGONLY|" & Marker)
        Threading.Thread.Sleep(500)
        Run("FILES|GETEVENTLOG|" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "|60|activity")
        Assert.Contains(Marker, File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "activity.CalneFen.log")))
    End Sub

    ' The imported bytes leave with the routine's next run; the AppServer stand-in keeps what it is sent.
    <Fact>
    Public Sub ImportedFileReachesTheAppServer()
        Dim Dir As String = Folder()
        File.WriteAllBytes(Path.Combine(Dir, "card.bin"), {7, 8, 9})
        Dim Rows As String = "<vicCmd><Identifier>1</Identifier><cOrder>1</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>false</CmdProcessed><Target>FILES</Target><Cmd>IMPORT</Cmd></vicCmd>"
        Dim Values As String() = {"card.bin", Dir, "no", "", ""}
        For i As Integer = 1 To 5
            Rows &= "<Params><Identifier>1</Identifier><pOrder>" & i & "</pOrder><VarChar>" & Values(i - 1) & "</VarChar></Params>"
        Next
        File.WriteAllText(Path.Combine(Dir, "Import.xml"), "<Cmds>" & Rows & "</Cmds>")
        Ask("repeat=" & WebUtility.UrlEncode("300|2000") & "&session=&appserver=" & WebUtility.UrlEncode(Dir) & "&cmd1=" & WebUtility.UrlEncode("|Import"))
        Dim Received As New DataSet
        Received.ReadXml(Path.Combine(Dir, "Import.received.xml"))
        Assert.Equal({CByte(7), CByte(8), CByte(9)}, Received.Tables("Params").Select("pOrder = 5")(0)("VarBlob"))
    End Sub

    <Fact>
    Public Sub HidDeviceIsFoundOpenedWrittenAndClosed()
        File.WriteAllBytes(DeviceFile("hid-0801-0003.bin"), {})
        Run("FILES|HID-FINDANDOPEN|2049|3", "FILES|HID-WRITE|beep", "FILES|HID-CLOSE|")
        Assert.Equal("beep", File.ReadAllText(DeviceFile("hid-0801-0003.bin")))
        Assert.Matches("Command:HID-CLOSE; [^\n]*Result:OK", LogText())
    End Sub

    ' Unplugged after it was opened (a request kept alive as thread Hid): the write fails.
    <Fact>
    Public Sub HidWriteToAnUnpluggedDeviceFails()
        File.WriteAllBytes(DeviceFile("hid-0801-0004.bin"), {})
        Ask("thread=Hid&cmd1=" & WebUtility.UrlEncode("FILES|HID-FINDANDOPEN|2049|4"))
        File.Delete(DeviceFile("hid-0801-0004.bin"))
        Ask("thread=Hid&cmd1=" & WebUtility.UrlEncode("FILES|HID-WRITE|beep"))
        Assert.Equal("Error", LastResult("HID-WRITE"))
    End Sub

    <Fact>
    Public Sub AbsentHidDeviceIsNotFound()
        Run("FILES|HID-FINDANDOPEN|4660|22136")
        Assert.Matches("Command:HID-FINDANDOPEN; [^\n]*Result:Device Not Found", LogText())
    End Sub
End Class
