Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GenIOMobilLib
Imports NLog
Imports Xunit

''' <summary>Board files and device ids, resumed downloads and the bridge's connection.</summary>
Public Class GenIOFindsTests

    Public Sub New()
        ' Set per test so library code that logs has a logger.
        Globals.Log = LogManager.GetLogger("tests")
    End Sub

    ''' <summary>A new AppFolder whose boards folder holds the given files (name, lines).</summary>
    Private Shared Sub Boards(ParamArray files() As (Name As String, Lines As String()))
        ' A unique folder per call, so board files from other tests never mix in.
        Dim dir = Path.Combine(Path.GetTempPath(), "genio-" & Guid.NewGuid().ToString("N"))
        Globals.SetEnvironment(dir, Nothing)
        For Each f In files
            File.WriteAllLines(Path.Combine(dir, "boards", f.Name), f.Lines)
        Next
    End Sub

    <Fact>
    Public Sub EmptyLineInABoardFileIsSkipped()
        ' The empty line is dropped without taking an index, so "Stop button" stays input 1.
        Boards(("7.dat", {"#H", "Test board;", "#I", "Door;", "", "Stop button;", "#F"}))
        Dim info As New BoardInfo
        Assert.True(info.LoadBoard(7))
        Assert.Equal("Stop button", info.GetDI(1))
    End Sub

    <Fact>
    Public Sub ResetBoardInfoTakesTheNextBoardsHead()
        Boards(("7.dat", {"#H", "First board;"}), ("8.dat", {"#H", "Second board;"}))
        Dim info As New BoardInfo
        Assert.True(info.LoadBoard(7))
        ' Reset clears what board 7 loaded, so board 8's head is taken.
        info.Reset()
        Assert.True(info.LoadBoard(8))
        Assert.Equal("Second board", info.GetHead)
    End Sub

    <Fact>
    Public Sub AnotherBoardIdReplacesTheViews()
        ' In each file the line starting with * gives the view's title, "Access" or "Water".
        Boards(("7.dat", {"#I", "Door;", "#V", "*Access;", "Door;"}),
               ("8.dat", {"#I", "Pump;", "#V", "*Water;", "Pump;"}))
        Dim dev As New GenIODevice
        ' An input exists before the id is set, since board data is applied to signals already
        ' present.
        dev.DigitalInputs.Add(New DigitalInput(0))
        dev.BoardId = 7
        ' Setting a different id loads 8.dat, and its views replace board 7's rather than adding
        ' to them.
        dev.BoardId = 8
        Assert.Equal({"Water"}, dev.Views.Select(Function(v) v.Title).ToArray())
    End Sub

    <Fact>
    Public Sub ClearedDeviceLoadsTheSameBoardAgain()
        Boards(("7.dat", {"#I", "Door;"}))
        Dim dev As New GenIODevice
        dev.DigitalInputs.Add(New DigitalInput(0))
        dev.BoardId = 7
        ' After ClearStatus, setting the same id 7 again still loads the board file, which gives
        ' the new input its name.
        dev.ClearStatus()
        ' The next status reply fills the signals again, then gives the board id.
        dev.DigitalInputs.Add(New DigitalInput(0))
        dev.BoardId = 7
        Assert.Equal("Door", dev.DigitalInputs(0).Name)
    End Sub

    <Fact>
    Public Sub UnreadableStatusReplyKeepsPolling()
        Boards()
        Dim polls As Integer = 0
        Dim again As New TaskCompletionSource(Of Boolean)
        ' A status reply cut short after its header: the input states it counts are missing.
        Dim board As New FakeBoard(Function(req)
                                       If req(0) <> &H54 Then Return Nothing
                                       polls += 1
                                       If polls = 2 Then again.TrySetResult(True)
                                       Return New List(Of Byte) From {&H54, 5, 3, 2, 1, 7, 0, 0}
                                   End Function)
        Dim dev As New GenIODevice
        dev.SetDevice(board)
        dev.Connect()
        Dim proc As New StatusProcess(dev)
        proc.Start()
        Assert.True(again.Task.Wait(5000), "polling stopped")
        Assert.True(RunToEnd(proc, StopIt:=True))
    End Sub

    <Fact>
    Public Sub ResumedDownloadAddsOnlyTheMissingPackets()
        Dim board = NewBoard()
        board.AddSection(1, 65536, 256, True)
        Dim data = Enumerable.Range(0, 1000).Select(Function(i) CByte((i * 13) And &HFF)).ToArray()
        File.WriteAllBytes(board.SectionFile(1), data)
        ' An earlier transfer stopped after two packets of 256 bytes.
        Dim copy = Path.GetTempFileName()
        ' Resuming from packet 2 must append only bytes 512 to 999, 488 bytes in all, for the copy
        ' to match the source.
        File.WriteAllBytes(copy, data.Take(512).ToArray())
        Dim dev As New GenIODevice
        dev.SetDevice(board)
        Dim down As New SectionDownloadProcess(dev, copy, 1) With {.FromPacket = 2}
        Assert.True(RunToEnd(down))
        ' The process is back in IDLE once the download ends.
        Assert.Equal(SectionDownloadProcess.DOWNLOAD_SECTION_STATES.IDLE, down.State)
        Assert.Equal(data, File.ReadAllBytes(copy))
        File.Delete(copy)
    End Sub

    <Fact>
    Public Sub BridgeToAPortNobodyListensOnDoesNotConnect()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        ' The port is taken from a listener and then freed, so the connect below is refused.
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim board = NewBoard()
        board.Connect()
        Dim relay As New BridgeDevice With {.Ip = "127.0.0.1", .Port = port}
        relay.SetDevice(board)
        ' The refused connection ends the connect quietly, with no stream to read.
        Assert.True(relay.Connect().Wait(5000))
        relay.Close()
        ' A failed bridge connect leaves the board's own link open.
        Assert.True(board.IsConnected)
    End Sub

    <Fact>
    Public Sub BridgeClosedAfterThePeerDroppedClosesTheBoard()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim board = NewBoard()
        board.Connect()
        Dim relay As New BridgeDevice With {.Ip = "127.0.0.1", .Port = CType(listener.LocalEndpoint, IPEndPoint).Port}
        relay.SetDevice(board)
        Dim accepted = listener.AcceptTcpClientAsync()
        relay.Connect().Wait()
        Dim peer = accepted.Result
        ' Linger on with a zero timeout makes Close reset the connection rather than end it
        ' gracefully.
        peer.Client.LingerState = New LingerOption(True, 0)
        peer.Close()
        listener.Stop()
        ' The board's replies to a request on its link meet the reset connection.
        Dim request As New ProtocolDorrerix
        ' Address 250 is the one used in ProtocolTests' short frame, and &H54 is the request the
        ' tests' status replies answer.
        request.SetAddress(250)
        For i = 1 To 2
            ' Two requests 200 ms apart give the board's replies time to reach the reset
            ' connection.
            board.Write(request.Encode(New List(Of Byte) From {&H54, &H25}).ToArray())
            Threading.Thread.Sleep(200)
        Next
        relay.Close()
        ' After the reset connection, closing the bridge closes the board too, unlike after the
        ' refused connect above.
        Assert.False(board.IsConnected)
    End Sub
End Class
