' Stand-in for the Windows print spooler's raw printing (winspool.drv OpenPrinter/StartDocPrinter/
' WritePrinter/ClosePrinter behind NativeMethods): the bytes sent to a printer are appended to
' printer-<printer name>.prn in the folder named by VIC_DEVICE_DIR.
Imports System.IO

Namespace Global.TalteVio
    Public Class NativeMethods
        Private MainClassObj As Object
        Private Doc As FileStream

        Public Sub New(ByVal iMainClassObj As Object)
            MainClassObj = iMainClassObj
        End Sub

        Public Sub OpenPrint(ByVal PrinterName As String)
            Doc = New FileStream(Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), "printer-" & PrinterName & ".prn"), FileMode.Append)
        End Sub

        Public Sub SendStringToPrinter(ByVal PrinterName As String, ByVal Text As String)
            Dim Bytes As Byte() = System.Text.Encoding.Default.GetBytes(Text)
            Doc.Write(Bytes, 0, Bytes.Length)
        End Sub

        Public Sub ClosePrint()
            Doc.Close()
        End Sub
    End Class
End Namespace
