' Stand-in for the card printer SDK wrapper (nsZBRPrinter.ZBRPrinter over ZBRPrinter.dll): each
' magnetic encoding is appended to zebra.txt in the folder named by VIC_DEVICE_DIR as one line
' "<printer>|<track mask>|<track 1>|<track 2>|<track 3>". With no such folder the printer is absent.
Imports System.IO

Namespace Global.TalteVio.nsZBRPrinter
    Public Class ZBRPrinter
        Private PrinterName As String = Nothing

        Public Sub Open(ByVal DrvName As Byte(), ByRef ErrValue As Integer)
            If Directory.Exists(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "") Then
                PrinterName = System.Text.Encoding.ASCII.GetString(DrvName)
                ErrValue = 0
            Else
                ErrValue = -1
            End If
        End Sub

        Public Sub WriteMag(ByVal TrackNum As Integer, ByVal Track1 As String, ByVal Track2 As String, ByVal Track3 As String, ByRef Msg As String)
            If IsNothing(PrinterName) Then
                Msg = "Printer not open"
                Return
            End If
            File.AppendAllText(Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), "zebra.txt"),
                               PrinterName & "|" & TrackNum & "|" & If((TrackNum And 1) <> 0, Track1, "") & "|" & If((TrackNum And 2) <> 0, Track2, "") & "|" & If((TrackNum And 4) <> 0, Track3, "") & vbLf)
        End Sub

        Public Sub Close(ByRef ErrValue As Integer)
            ErrValue = If(IsNothing(PrinterName), 0, 1)
            PrinterName = Nothing
        End Sub
    End Class
End Namespace
