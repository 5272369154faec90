Imports System.Net

' The program as the window joins it: the listener on the configured port answers a request.
Public Class ProgramTests
    <Fact>
    Public Sub ListenerStartedAsTheWindowDoesAnswersWithTheCallback()
        Assert.Equal("cb({""success"":true});", Ask(""))
        Using Client As New WebClient
            Assert.Equal("({""success"":true});", Client.DownloadString("http://localhost:" & Port() & "/app/?callback=alert(1)"))
        End Using
    End Sub
End Class
