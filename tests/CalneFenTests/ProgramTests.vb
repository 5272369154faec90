Imports System.Net

' The program as the window joins it: the listener on the configured port answers a request.
Public Class ProgramTests
    <Fact>
    Public Sub ListenerStartedAsTheWindowDoesAnswersWithTheCallback()
        Dim Frm As New _VicMainFrm
        SetFrm(Frm)
        Frm.UIThread = Frm
        Frm.HTTPListener = New CalneFen.HTTP(Frm)
        Assert.Equal("", Frm.HTTPListener.StartHTTPListener("http://*:48290/", False))
        Using Client As New WebClient
            Assert.Equal("cb({""success"":true});", Client.DownloadString("http://localhost:48290/app/?callback=cb"))
            Assert.Equal("({""success"":true});", Client.DownloadString("http://localhost:48290/app/?callback=alert(1)"))
        End Using
        Frm.HTTPListener.StopHTTPListener("48290")
    End Sub
End Class
