Imports System.IO
Imports GenIOMobilLib
Imports NLog
Imports Xunit

Public Class BoardTests

    Public Sub New()
        ' Set per test so library code that logs has a logger.
        Globals.Log = LogManager.GetLogger("tests")
    End Sub

    Private Shared Function NewAppFolder() As String
        ' A unique folder per call, set as the library's environment; tests write straight into
        ' its boards subfolder.
        Dim dir = Path.Combine(Path.GetTempPath(), "genio-" & Guid.NewGuid().ToString("N"))
        Globals.SetEnvironment(dir, Nothing)
        Return dir
    End Function

    <Fact>
    Public Sub BoardFileGivesNamesAndFallbacks()
        Dim dir = NewAppFolder()
        ' Each data line ends with a terminator character that the loader drops.
        File.WriteAllLines(Path.Combine(dir, "boards", "7.dat"),
            {"#H", "Test board;", "#I", "Door;", "Stop button;", "#E", "Overcurrent;", "#a", "0,1,Heating;", "#F"})
        Dim info As New BoardInfo
        ' "7.dat" in the boards folder is found by board id 7.
        Assert.True(info.LoadBoard(7))
        Assert.Equal("Test board", info.GetHead)
        ' Index 1 is the second input line.
        Assert.Equal("Stop button", info.GetDI(1))
        ' An index with no line falls back to DI plus the index plus 1; GetDO(0) gives "DO1"
        ' because no line in the file names an output.
        Assert.Equal("DI3", info.GetDI(2))
        Assert.Equal("DO1", info.GetDO(0))
        ' Error codes start at 17.
        Assert.Equal("Overcurrent", info.GetErrors(17))
        ' Only code 17 is named, so 18 gets "???".
        Assert.Equal("???", info.GetErrors(18))
        Assert.Equal("Heating", info.GetActionsDetail(0, 1))
        ' Only action 0, state 1 is named; state 2 falls back to "ACT0:ST2".
        Assert.Equal("ACT0:ST2", info.GetActionsDetail(0, 2))
        ' No 8.dat exists, so loading board 8 fails.
        Assert.False(New BoardInfo().LoadBoard(8))
    End Sub

    <Fact>
    Public Sub StatusReplyFillsSignals()
        NewAppFolder()
        Dim polls As Integer = 0
        Dim secondPoll As New TaskCompletionSource(Of Boolean)
        ' 5 DI (ON OFF ERROR UNKNOWN ON), 3 DO (OFF ON ON), AI 300 and 65535, AO 0x1234, board 7,
        ' no action, no error, version 2.5.
        Dim reply = New Integer() {&H54, 5, 3, 2, 1, 7, 0, 0, &HE1, &H1, &H14, &H1, &H2C, &HFF, &HFF, &H12, &H34, 2, 5}.Select(Function(x) CByte(x)).ToList()
        ' Answers only requests starting with &H54 and counts them; a second poll shows the
        ' process polls repeatedly.
        Dim board As New FakeBoard(Function(req)
                                       If req(0) <> &H54 Then Return Nothing
                                       polls += 1
                                       If polls = 2 Then secondPoll.TrySetResult(True)
                                       Return reply
                                   End Function)
        Dim dev As New GenIODevice
        dev.SetDevice(board)
        dev.Connect()
        Dim proc As New StatusProcess(dev)
        Dim finished As New TaskCompletionSource(Of Boolean)
        AddHandler proc.OnProcessFinished, Sub(s) finished.TrySetResult(True)
        proc.Start()
        Assert.True(secondPoll.Task.Wait(5000), "no second status poll")
        ' Stopping raises OnProcessFinished, awaited below.
        proc.Stop()
        Assert.True(finished.Task.Wait(5000))

        Assert.Equal({DigitalInput.STATES.ON, DigitalInput.STATES.OFF, DigitalInput.STATES.ERROR, DigitalInput.STATES.UNKNOWN, DigitalInput.STATES.ON},
                     dev.DigitalInputs.Select(Function(x) x.State).ToArray())
        Assert.Equal({DigitalOutput.STATES.OFF, DigitalOutput.STATES.ON, DigitalOutput.STATES.ON},
                     dev.DigitalOutputs.Select(Function(x) x.State).ToArray())
        Assert.Equal(New UShort() {300, 65535}, dev.AnalogInputs.Select(Function(x) x.Value).ToArray())
        Assert.Equal(&H1234US, dev.AnalogOutputs(0).Value)
        Assert.Equal(7US, dev.BoardId)
        Assert.Equal("2.5", dev.BoardVersion)
        ' Names fall back to DI1 as this folder holds no board 7 file.
        Assert.Equal("DI1", dev.DigitalInputs(0).Name)
        ' Stopping the process also leaves the board closed.
        Assert.False(board.IsConnected)
    End Sub
End Class
