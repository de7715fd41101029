' Example for the GenIOMobilLib library. It does the caller's part only: sets the library's Globals,
' opens a board (the stand-in board of stubs/genio_board, as this machine lists no serial port) and
' runs the job named on the command line:
'   status [output] [inputs]   one poll printed, output N (1-8) switched, the next poll printed;
'                              inputs such as 1010 are given to the board first
'   counters                   counters and fault history (a status poll first, then statistics)
'   info <section>             section information
'   download <section> <file>  the section's content into a file
'   upload <section> <file>    a file into the section
'   peldevel                   wall-box: settings, state, charging toggled, calendar and settings set
'   bridge                     a status request from a TCP peer on 127.0.0.1 through the bridge
'   sign-check <file> [application type] [cpu]
' The board description (boards/300.dat) and the board's sections (sections/section<N>.bin;
' section 1 holds 64 KiB, section 2 is not enabled) are beside the program.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports GenIOMobilLib
Imports NLog

Module Program
    ''' <summary>
    ''' WaitMs bounds every wait in this module: reply and event queue takes, process ends, the
    ''' bridge's naming loop and its frame read.
    ''' </summary>
    Const WaitMs As Integer = 10000

    ''' <summary>
    ''' Returns the process exit code: 0 when the job succeeded, 1 from Fail or a failed check, 2
    ''' when no job or an unknown job is named.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: GenIOExample status [output] [inputs] | counters | info <section> | download <section> <file> | upload <section> <file> | peldevel | bridge | sign-check <file> [type] [cpu]")
            Return 2
        End If
        ' The library logs through Globals.Log and reads board descriptions from AppFolder/boards.
        LogManager.Setup().LoadConfiguration(Sub(c) c.ForLogger().FilterMinLevel(LogLevel.Info).WriteToConsole("${level}: ${message}${onexception:${newline}${exception:format=tostring}}", stderr:=True))
        Globals.Log = LogManager.GetLogger("GenIOExample")
        Globals.SetEnvironment(AppContext.BaseDirectory, Nothing)

        Dim board As New StandInBoard(Path.Combine(AppContext.BaseDirectory, "sections"))
        ' Both sections are added whatever the job, so info, download and upload can name either
        ' one; the last argument marks section 2 as the section that is not enabled.
        board.AddSection(1, 65536, 256, True)
        board.AddSection(2, 4096, 256, False)
        ' Every job but the wall-box and the bridge (which take the IDevice itself) opens the board
        ' through a GenIODevice.
        Dim dev As New GenIODevice
        If args(0) <> "peldevel" AndAlso args(0) <> "bridge" Then dev.SetDevice(board)
        Select Case args(0)
            Case "status"
                ' Each character of the third argument becomes one input byte: "1" gives 1 and any
                ' other character 0, so "1010" gives {1, 0, 1, 0}; they are set before the device
                ' connects, so the first poll already reports them.
                If args.Length > 2 Then board.Inputs = args(2).Select(Function(c) If(c = "1"c, CByte(1), CByte(0))).ToArray()
                ' With no output number, output 2 is switched.
                Return Status(dev, If(args.Length > 1, CInt(args(1)), 2))
            Case "counters"
                ' Counters and faults are put on the board before the device connects, so the
                ' statistics round has data to return.
                board.Counters.Add(New UInteger() {120, 12})
                board.Counters.Add(New UInteger() {3400, 85})
                For i = 1 To 10
                    ' Mod binds tighter than +, so the code is 17 + (i Mod 4): for i = 1 to 10
                    ' that gives 18, 19, 20, 17, 18, 19, 20, 17, 18, 19, with second values 1007,
                    ' 1014 up to 1070 and third values 10 up to 100.
                    board.AddFault(CByte(17 + i Mod 4), CUInt(1000 + i * 7), CShort(i * 10))
                Next
                Return Counters(dev)
            Case "info"
                Return Info(dev, CInt(args(1)))
            Case "download"
                Return Download(dev, CInt(args(1)), args(2))
            Case "upload"
                Return Upload(dev, CInt(args(1)), args(2))
            Case "peldevel"
                Return WallBox(board)
            Case "bridge"
                Return Bridge(board)
            Case "sign-check"
                ' When omitted, the application type is APPLICATION and the cpu STM32F4XX.
                Return SignCheck(args(1), If(args.Length > 2, args(2), "APPLICATION"), If(args.Length > 3, args(3), "STM32F4XX"))
        End Select
        ' Reached only when no Case matched, since every Case returns.
        Console.Error.WriteLine("unknown job " & args(0))
        Return 2
    End Function

    ''' <summary>
    ''' Writes to standard output, not standard error, so the failure line sits among the job's
    ''' printed results; the result is always 1.
    ''' </summary>
    Private Function Fail(Message As String) As Integer
        Console.WriteLine("FAILED: " & Message)
        Return 1
    End Function

    ''' <summary>The first byte of each reply the device decodes, taken after the process's own handler.</summary>
    Private Function Replies(Dev As GenIODevice) As BlockingCollection(Of Byte)
        Dim q As New BlockingCollection(Of Byte)
        ' Only replies decoded after this handler is added reach the queue, so each job calls
        ' Replies before starting its process.
        AddHandler Dev.IncommingData, Sub(s, d) q.Add(d(0))
        Return q
    End Function

    ''' <summary>
    ''' Replies with other codes are taken and dropped until Code arrives, so a later WaitFor cannot
    ''' see them. Both the per-take timeout and the overall deadline are WaitMs, so a steady stream
    ''' of unmatched replies still ends the wait after about ten seconds.
    ''' </summary>
    Private Function WaitFor(Q As BlockingCollection(Of Byte), Code As Byte) As Boolean
        Dim b As Byte
        Dim until = Date.Now.AddMilliseconds(WaitMs)
        While Q.TryTake(b, WaitMs) AndAlso Date.Now < until
            If b = Code Then Return True
        End While
        Return False
    End Function

    ''' <summary>
    ''' The handler is attached before Start so a process that finishes at once still sets the
    ''' event; AndAlso skips the wait when Start returns False.
    ''' </summary>
    Private Function RunToEnd(Proc As GenIOProcess) As Boolean
        Dim ended As New ManualResetEventSlim
        AddHandler Proc.OnProcessFinished, Sub(s) ended.Set()
        Return Proc.Start() AndAlso ended.Wait(WaitMs)
    End Function

    ''' <summary>
    ''' As in RunToEnd, the handler goes on before Stop so an immediate finish is not missed.
    ''' </summary>
    Private Function StopStatus(Proc As StatusProcess) As Boolean
        Dim ended As New ManualResetEventSlim
        AddHandler Proc.OnProcessFinished, Sub(s) ended.Set()
        Proc.Stop()
        Return ended.Wait(WaitMs)
    End Function

    Private Sub PrintStatus(Dev As GenIODevice)
        Console.WriteLine(Dev.Identification)
        Console.WriteLine("  inputs : " & String.Join(", ", Dev.DigitalInputs.Select(Function(x) x.Name & "=" & x.State.ToString())))
        Console.WriteLine("  outputs: " & String.Join(", ", Dev.DigitalOutputs.Select(Function(x) x.Name & "=" & x.State.ToString())))
        ' Analog inputs and analog outputs are joined into one list, inputs first.
        Console.WriteLine("  analog : " & String.Join(", ", Dev.AnalogInputs.Select(Function(x) x.Name & "=" & x.Value).Concat(Dev.AnalogOutputs.Select(Function(x) x.Name & "=" & x.Value))))
        Console.WriteLine("  last error: {0}", Dev.LastError)
    End Sub

    Private Function Status(Dev As GenIODevice, Output As Integer) As Integer
        Dev.Connect()
        Dim proc As New StatusProcess(Dev) With {.Mode = StatusProcess.STATUS_MODE.ONLINE}
        Dim q = Replies(Dev)
        proc.Start()
        ' The output number is checked only after this first reply, from which the board and its
        ' lists are read.
        If Not WaitFor(q, GenIOCommand.GENIO_COMMANDS.STATUS) Then Return Fail("no status reply")
        PrintStatus(Dev)
        ' Output is numbered from one: output 2 picks DigitalOutputs(1).
        If Output < 1 OrElse Output > Dev.DigitalOutputs.Count Then Return Fail("the board has outputs 1 to " & Dev.DigitalOutputs.Count)
        Dim o = Dev.DigitalOutputs(Output - 1)
        ' Any state other than ON leads to switching on.
        Dim turnOn = o.State <> DigitalOutput.STATES.ON
        Console.WriteLine("switching {0} {1}", o.Name, If(turnOn, "on", "off"))
        ' As a bound button would: the command goes out ahead of the next poll.
        If turnOn Then o.OutputOn.Execute(Nothing) Else o.OutputOff.Execute(Nothing)
        ' The command's own reply must come first and a STATUS reply after it, so the second print
        ' shows the board after the switch; a STATUS reply that arrives before the command's reply
        ' is dropped by WaitFor.
        If Not (WaitFor(q, If(turnOn, GenIOCommand.GENIO_COMMANDS.OUTPUT_ON, GenIOCommand.GENIO_COMMANDS.OUTPUT_OFF)) AndAlso WaitFor(q, GenIOCommand.GENIO_COMMANDS.STATUS)) Then Return Fail("no poll after switching")
        PrintStatus(Dev)
        ' Exit code 0 needs the poll to stop within WaitMs.
        Return If(StopStatus(proc), 0, Fail("the status process did not end"))
    End Function

    Private Function Counters(Dev As GenIODevice) As Integer
        Dev.Connect()
        Dim proc As New StatusProcess(Dev) With {.Mode = StatusProcess.STATUS_MODE.ONLINE}
        Dim q = Replies(Dev)
        proc.Start()
        ' The first status reply gives the board and its description; statistics then take the
        ' place of the status poll: fault records, faults per code, counters, and round again.
        If Not WaitFor(q, GenIOCommand.GENIO_COMMANDS.STATUS) Then Return Fail("no status reply")
        proc.StatisticsEnabled = True
        ' Waiting for the counters reply alone is enough, as it comes after the fault records and
        ' faults per code in each round.
        Dim gotCounters = WaitFor(q, GenIOCommand.GENIO_COMMANDS.CONTADORES)
        ' The process is stopped before gotCounters is checked, so the poll ends on both outcomes.
        If Not StopStatus(proc) Then Return Fail("the status process did not end")
        If Not gotCounters Then Return Fail("no counters reply")
        Console.WriteLine(Dev.DataTimeStamp)
        For Each c In Dev.Counters
            Console.WriteLine("  counter {0}: total {1}, partial {2}", c.Name, c.Total, c.Partial)
        Next
        For Each f In Dev.Incidences
            Console.WriteLine("  fault {0} (group/error {1}) at operation {2}, value {3}", f.Name, f.GroupCode, f.Operation, f.Value)
        Next
        For Each g In Dev.IncidenceGroups
            Console.WriteLine("  {0}: {1} times", g.Name, g.Value)
        Next
        Return 0
    End Function

    Private Function Info(Dev As GenIODevice, Section As Integer) As Integer
        Dim p As New SectionInfoProcess(Dev, Section)
        If Not RunToEnd(p) Then Return Fail("no section information")
        Console.WriteLine("section {0}: enabled {1}, size {2}, packet {3}, state {4}, mode {5}, filled {6}, board {7}",
                          p.Id, p.Enabled, p.Size, p.PacketSize, p.SectionState, p.Mode, p.FilledSize, p.BoardId)
        ' A process that ends in TIMEOUT state still prints its fields but gives exit code 1.
        Return If(p.SectionState = SectionInfoProcess.SECTION_STATE.TIMEOUT, 1, 0)
    End Function

    Private Function Download(Dev As GenIODevice, Section As Integer, FileName As String) As Integer
        Dim p As New SectionDownloadProcess(Dev, FileName, Section)
        Dim ended = RunToEnd(p)
        ' Printed before the end is checked, so an unfinished download still shows how far it got.
        Console.WriteLine("download of section {0}: {1}, {2} of {3} bytes, {4}", Section, p.State, p.Received, p.ToReceive, p.UIMessage)
        If Not ended Then Return Fail("the download did not end")
        Return If(p.State = SectionDownloadProcess.DOWNLOAD_SECTION_STATES.IDLE, 0, 1)
    End Function

    Private Function Upload(Dev As GenIODevice, Section As Integer, FileName As String) As Integer
        ' The size sent is the file's length when the job starts; FileInfo.Length throws
        ' FileNotFoundException for a missing file.
        Dim p As New SectionUploadProcess(Dev, FileName, CInt(New FileInfo(FileName).Length), Section)
        Dim ended = RunToEnd(p)
        Console.WriteLine("upload to section {0}: {1}, {2} of {3} bytes, {4}", Section, p.State, p.Sent, p.ToSend, p.UIMessage)
        If Not ended Then Return Fail("the upload did not end")
        ' A refused signature also ends in IDLE, with packets left unacknowledged.
        Return If(p.State = SectionUploadProcess.UPLOAD_SECTION_STATES.IDLE AndAlso p.Progress = p.MaxProgress, 0, 1)
    End Function

    ''' <summary>
    ''' Every handler posts a name to events, and the wait lambda takes names until the one asked
    ''' for, dropping the rest, exactly as WaitFor does with reply codes.
    ''' </summary>
    Private Function WallBox(Board As IDevice) As Integer
        Dim api As New PeldevelAPI
        Dim events As New BlockingCollection(Of String)
        Dim charging As Boolean
        AddHandler api.OnSettingsReceived, Sub(s, cp)
                                               Console.WriteLine("settings: {0}, {1} kW, max {2} A, pin {3}, serial {4}, version {5}, product {6}",
                                                                 cp.Connection, cp.CompanyPower, cp.MaxPower, cp.Pin, cp.Serial, cp.Version, cp.Product)
                                               events.Add("settings")
                                           End Sub
        AddHandler api.OnStateReceived, Sub(s, st, err, secs, clock)
                                            Console.WriteLine("state: {0}, error {1}, charging for {2} s, clock {3:yyyy-MM-dd HH:mm:ss}", st, err, secs, clock)
                                            ' Written on the API's event thread and read here only
                                            ' after wait("state") has returned.
                                            charging = st = PeldevelAPI.STATES.CARGANDO
                                            events.Add("state")
                                        End Sub
        AddHandler api.OnCalendarReceived, Sub(s, days)
                                               Console.WriteLine("calendar: " & String.Join(" ", days))
                                               events.Add("calendar")
                                           End Sub
        AddHandler api.OnToggleSent, Sub(s) events.Add("toggled")
        AddHandler api.OnCalendarSent, Sub(s) events.Add("calendar sent")
        AddHandler api.OnSettingsSent, Sub(s) events.Add("settings sent")
        ' Refusals and timeouts are only printed and post no event, so the pending wait runs out
        ' its WaitMs and ok turns False.
        AddHandler api.OnCommandFailed, Sub(s, d) Console.WriteLine("refused: " & BitConverter.ToString(d.ToArray()))
        AddHandler api.OnCommandTimeout, Sub(s) Console.WriteLine("no answer in time")
        Dim wait = Function(name As String)
                       Dim e As String = Nothing
                       Dim until = Date.Now.AddMilliseconds(WaitMs)
                       While events.TryTake(e, WaitMs) AndAlso Date.Now < until
                           If e = name Then Return True
                       End While
                       Return False
                   End Function

        ' The API sends over a link that is already open, and only once told it is.
        Board.Connect()
        api.SetDevice(Board)
        api.IsConnected = True
        api.StartPolling()
        ' A state event arriving before the settings is dropped by wait("settings"), and the next
        ' state event is awaited.
        Dim ok = wait("settings") AndAlso wait("state")
        Console.WriteLine("turning charging {0}", If(charging, "off", "on"))
        ' Charging is switched to the opposite of the state just received.
        api.AddCommand(If(charging, PeldevelAPI.COMMANDS.TOGGLE_CHARGING_OFF, PeldevelAPI.COMMANDS.TOGGLE_CHARGING_ON))
        ok = ok AndAlso wait("toggled") AndAlso wait("state")
        ' Weekdays 08-18, weekends all day.
        Dim week As New List(Of String)
        For d = 1 To 7
            ' One character per hour: days 1 to 5 get 8 zeros, 10 ones (hours 08 to 17) and 6
            ' zeros, days 6 and 7 get 24 ones.
            week.Add(If(d <= 5, New String("0"c, 8) & New String("1"c, 10) & New String("0"c, 6), New String("1"c, 24)))
        Next
        api.SetCalendar(week)
        ' Once one wait fails, AndAlso skips the later waits, but the remaining commands are still
        ' queued.
        ok = ok AndAlso wait("calendar sent")
        api.AddCommand(PeldevelAPI.COMMANDS.GET_CALENDAR)
        ok = ok AndAlso wait("calendar")
        api.SetSettings(PeldevelAPI.CONNECTION_TYPES.TRIPHASIC, 7.4F, 16)
        ok = ok AndAlso wait("settings sent")
        api.AddCommand(PeldevelAPI.COMMANDS.GET_SETTINGS)
        ' The settings read back are printed by the OnSettingsReceived handler, so the values just
        ' set can be compared.
        ok = ok AndAlso wait("settings")
        ' Polling stops whether or not every answer came.
        api.StopPolling()
        Return If(ok, 0, Fail("a wall-box answer is missing"))
    End Function

    Private Function Bridge(Board As StandInBoard) As Integer
        ' D5 pads the board id to five digits, so 42 becomes "00042"; Using disposes the peer on
        ' every return, including the Fail paths.
        Using peer As New BridgePeer(Board.BoardId.ToString("D5"))
            Dim relay As New BridgeDevice With {.Ip = "127.0.0.1", .Port = peer.Port}
            Board.Connect()
            relay.SetDevice(Board)
            ' Wait blocks until the relay's connection task has completed.
            relay.Connect().Wait()
            ' The peer names the board first; only later bytes are relayed.
            Dim until = Date.Now.AddMilliseconds(WaitMs)
            ' Checked every 20 ms until the peer's naming sets ID or WaitMs passes.
            While relay.ID Is Nothing AndAlso Date.Now < until
                Thread.Sleep(20)
            End While
            If relay.ID Is Nothing Then Return Fail("the peer did not name the board")
            Dim request As New ProtocolDorrerix
            request.SetAddress(250)
            ' The request is framed in the short form to address 250 and carries the STATUS
            ' command with its online parameter.
            peer.Send(request.Encode(New List(Of Byte) From {GenIOCommand.GENIO_COMMANDS.STATUS, GenIOCommand.PARAMETERS.STATUS_ONLINE}))
            ' Nothing when no frame arrives within WaitMs.
            Dim reply = peer.ReadFrame(WaitMs)
            If reply Is Nothing Then Return Fail("no reply through the bridge")
            Console.WriteLine("bridge for board {0}: the peer got {1}", relay.ID, BitConverter.ToString(reply.ToArray()))
            Console.WriteLine("{0} bytes relayed to the board, {1} back", relay.DownloadedBytes, relay.UploadedBytes)
            ' The relay is closed before the Using block disposes the peer.
            relay.Close()
        End Using
        Return 0
    End Function

    Private Function SignCheck(FileName As String, AppType As String, Cpu As String) As Integer
        Dim signer As New FileSigner
        If signer.ValidateSignature(AppType, Cpu, FileName) Then
            ' The signer's Filename, Version and Product are read only after a successful
            ' validation.
            Console.WriteLine("{0}: signed for {1} {2}: {3} version {4}, product {5}", FileName, AppType, Cpu, signer.Filename, signer.Version, signer.Product)
            Return 0
        End If
        Console.WriteLine("{0}: not signed for {1} {2}", FileName, AppType, Cpu)
        Return 1
    End Function
End Module
