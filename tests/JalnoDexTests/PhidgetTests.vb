' PHIDGET (JalnoDex) as a request reaches it; the board's relay states are in its device file.
Public Class PhidgetTests
    ' The plug-in keeps its MainClass alive as thread PhidgetThread, so each request names it and
    ' reaches the same board object.
    Private Function Cmds(ParamArray Commands() As String) As String
        ' Every command goes under the one thread name, numbered from cmd1 in the order given.
        Dim Query As String = "thread=PhidgetThread"
        For i = 0 To Commands.Length - 1
            Query &= "&cmd" & (i + 1) & "=" & WebUtility.UrlEncode(Commands(i))
        Next
        Return Ask(Query)
    End Function

    ' A fresh board file for each test's board.
    Private Function Board(Serial As Integer) As String
        ' Each serial has its own file, so tests on different boards do not see each other's
        ' relays.
        Dim BoardFile As String = Path.Combine(DeviceDir(), "phidget-" & Serial & ".txt")
        ' The file is deleted first, so what the test reads was written only by its own commands.
        File.Delete(BoardFile)
        Return BoardFile
    End Function

    <Fact>
    Public Sub OpenMarksTheBoardOpen()
        Dim BoardFile As String = Board(11001)
        ' OPEN writes only the state line, "state=open", for a fresh board.
        Assert.Equal("cb({""success"":true});", Cmds("PHIDGET|OPEN|11001"))
        Assert.Equal({"state=open"}, File.ReadAllLines(BoardFile))
    End Sub

    <Fact>
    Public Sub OutputSwitchesARelayOnAndOff()
        Dim BoardFile As String = Board(11002)
        ' "true" and "True" both switch a relay on. The last command gives relay 1 the value "1",
        ' and the file then shows output1=False.
        Cmds("PHIDGET|OPEN|11002", "PHIDGET|OUTPUT|0|true", "PHIDGET|OUTPUT|1|True", "PHIDGET|OUTPUT|1|1")
        ' The file holds one line per relay touched, after the state line, with each relay's last
        ' value.
        Assert.Equal({"state=open", "output0=True", "output1=False"}, File.ReadAllLines(BoardFile))
    End Sub

    <Fact>
    Public Sub PauseWaitsItsMilliseconds()
        Dim Watch As Stopwatch = Stopwatch.StartNew
        ' PAUSE holds the request, so the answer comes only after its milliseconds.
        Cmds("PHIDGET|PAUSE|700")
        Assert.True(Watch.ElapsedMilliseconds >= 700)
    End Sub

    <Fact>
    Public Sub CloseMarksTheBoardClosed()
        Dim BoardFile As String = Board(11003)
        ' CLOSE changes only the state line; relay 2 keeps its True.
        Cmds("PHIDGET|OPEN|11003", "PHIDGET|OUTPUT|2|true", "PHIDGET|CLOSE")
        Assert.Equal({"state=closed", "output2=True"}, File.ReadAllLines(BoardFile))
    End Sub

    <Fact>
    Public Sub BundleSwitchesTwoOutputsWithAPauseBetween()
        Dim BoardFile As String = Board(11004)
        Dim Watch As Stopwatch = Stopwatch.StartNew
        ' CMDBUNDLE names group Relays under thread RelayThread. The four commands prefixed
        ' "Relays:" run through the bundle, in order.
        Cmds("PHIDGET|CMDBUNDLE|Relays|RelayThread", "Relays:PHIDGET|OPEN|11004", "Relays:PHIDGET|OUTPUT|0|true",
             "Relays:PHIDGET|PAUSE|500", "Relays:PHIDGET|OUTPUT|3|true")
        ' The answer arrives only after the bundle's 500 ms pause.
        Assert.True(Watch.ElapsedMilliseconds >= 500)
        ' Both relays are on and the board is open, so every bundled command ran.
        Assert.Equal({"state=open", "output0=True", "output3=True"}, File.ReadAllLines(BoardFile))
    End Sub

    <Fact>
    Public Sub OutputWithANonNumberIndexSwitchesNothingAndTheNextCommandRuns()
        Dim BoardFile As String = Board(11005)
        ' "one" is not a number: no line is written for it, the request still succeeds, and the
        ' next OUTPUT runs.
        Assert.Equal("cb({""success"":true});", Cmds("PHIDGET|OPEN|11005", "PHIDGET|OUTPUT|one|true", "PHIDGET|OUTPUT|1|true"))
        Assert.Equal({"state=open", "output1=True"}, File.ReadAllLines(BoardFile))
    End Sub

    ' Without thread=, each request drives the board object it made, not an earlier request's.
    <Fact>
    Public Sub RequestsWithoutAThreadEachDriveTheirOwnBoard()
        Dim First As String = Board(11006), Second As String = Board(11007)
        ' This request opens board 11006 and switches relay 0.
        Ask("cmd1=" & WebUtility.UrlEncode("PHIDGET|OPEN|11006") & "&cmd2=" & WebUtility.UrlEncode("PHIDGET|OUTPUT|0|true"))
        ' The second request opens 11007 and switches relay 4. Its OUTPUT must reach 11007, not
        ' the first request's board.
        Ask("cmd1=" & WebUtility.UrlEncode("PHIDGET|OPEN|11007") & "&cmd2=" & WebUtility.UrlEncode("PHIDGET|OUTPUT|4|true"))
        ' Each file holds only its own board's relay.
        Assert.Equal({"state=open", "output0=True"}, File.ReadAllLines(First))
        Assert.Equal({"state=open", "output4=True"}, File.ReadAllLines(Second))
    End Sub
End Class
