' Stand-in for the PDF printing library (PdfPrintingNet): a job sent to a printer is appended to
' printer-<printer name>.prn in the folder named by VIC_DEVICE_DIR, as one line
' "PdfPrint paper=<width>x<height> landscape=<True|False> scale=<Shrink|Fit|None>" and the PDF bytes.
Imports System.Drawing.Printing
Imports System.IO

Namespace Global.PdfPrintingNet
    Public Class PdfPrint
        Public Enum Status
            NotSet
            Success
            Failed
        End Enum

        Public Enum ScaleTypes
            None
            Fit
            Shrink
        End Enum

        Public PrinterName As String = ""
        Public PaperSize As PaperSize
        Public IsLandscape As Boolean
        Public Scale As ScaleTypes = ScaleTypes.Shrink

        Public Sub New(ByVal Licensee As String, ByVal LicenseKey As String)
        End Sub

        Public Function Print(ByVal FileName As String) As Status
            Dim Pdf As Byte() = File.ReadAllBytes(FileName)
            If Pdf.Length < 4 OrElse System.Text.Encoding.ASCII.GetString(Pdf, 0, 4) <> "%PDF" Then Return Status.Failed
            Using Doc As New FileStream(Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), "printer-" & PrinterName & ".prn"), FileMode.Append)
                Dim Job As Byte() = System.Text.Encoding.ASCII.GetBytes("PdfPrint paper=" & If(IsNothing(PaperSize), "", PaperSize.Width & "x" & PaperSize.Height) & " landscape=" & IsLandscape & " scale=" & Scale.ToString & vbLf)
                Doc.Write(Job, 0, Job.Length)
                Doc.Write(Pdf, 0, Pdf.Length)
            End Using
            Return Status.Success
        End Function
    End Class
End Namespace
