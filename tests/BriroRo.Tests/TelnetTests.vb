Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports BriroRo
Imports Xunit

''' <summary>
''' The telnet console: a TelnetClient on a loopback socket, the program's CardsManager on the pty of
''' stubs/stm_board.py (the STM board), and an installation loaded from a database made by
''' DbMigrations with two RS485 charge points whose firmware marks them for the 217 and 318 updates.
''' </summary>
<Collection("LinuxManager")>
Public Class TelnetTests
    Implements IDisposable

    ''' <summary>
    ''' Under xUnit each test gets a fresh instance, so each test gets its own folder. The folder
    ''' holds the database, the board's link and upd folder, and the firmware and profile files, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateTempSubdirectory("em-telnet").FullName
    ''' <summary>
    ''' The stub board process; the tests also write commands to its standard input, as "offline 5"
    ''' does.
    ''' </summary>
    Private ReadOnly Board As Process
    Private ReadOnly Manager As CardsManager
    ''' <summary>
    ''' Port 0 lets the system pick a free port, read back from LocalEndpoint when connecting.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Client As TelnetClient
    ''' <summary>
    ''' The test's side of the telnet connection, acting as the user typing at the console.
    ''' </summary>
    Private ReadOnly Console As Socket
    ''' <summary>
    ''' Screen holds everything received so far, and Cursor the index just past the last match, so
    ''' each Until looks only at newer text.
    ''' </summary>
    Private Screen As String = ""
    Private Cursor As Integer

    ''' <summary>
    ''' The order matters: settings and the connection string before migrating, rows before the
    ''' installation loads, the board's link before the manager opens it, and the listener before
    ''' the console connects.
    ''' </summary>
    Public Sub New()
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("tests")
        ' The update tests write their profiles, images and signed file straight into Dir, where
        ' the program looks for firmware.
        Settings.FirmwarePath = Dir
        CPTunning.AwaitCarReponse = 5                       ' as appsettings.json: a point that stops answering re-arms its pilot timer with it
        ' Set before Migrate so the schema is created in this test's folder.
        DataStore.Models.puntsContext.SqliteConnectionString = $"Data Source={Dir}/punts.db"
        Dim Migrations As New DataStore.Models.DbMigrations()
        Migrations.Migrate()
        Using Db As New Microsoft.Data.Sqlite.SqliteConnection(DataStore.Models.puntsContext.SqliteConnectionString), Cmd = Db.CreateCommand()
            Db.Open()
            ' Points 1 and 5 sit at addresses 1 and 3; the menu lists them as "1 - ... @1" and "5
            ' - ... @3", and the update messages name CP005 by address 3.
            Cmd.CommandText = "INSERT INTO Installations VALUES (1, 'Site A', 63, 50, 0, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, VendorModel, PollingInterval, MaxBoxCurrent, Firmware) VALUES
 (1, 'CP001', 1, 1, 0, 'DORRERIX', 'M', 2500, 32, '2.15#DORRERIX217 DORRERIX318'), (5, 'CP005', 1, 3, 0, 'DORRERIX', 'M', 2500, 32, '2.15#DORRERIX217 DORRERIX318');
INSERT INTO Connectors VALUES ('CP001', 1, 'CP001 left', 'R', 6, 32, 0), ('CP005', 1, 'CP005', 'S', 6, 32, 0);"
            Cmd.ExecuteNonQuery()
        End Using

        Dim Root = AppContext.BaseDirectory
        ' Walks up from the test binaries until a parent folder holds stubs.
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root)
        Loop
        Dim Link = Path.Combine(Dir, "stm")
        ' Standard input carries commands to the stub; its output and error are redirected and
        ' drained by the async readers below so a full pipe never stalls it.
        Dim Start As New ProcessStartInfo("python3") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The manager opens the pty link the stub makes at --link, and the stub keeps delivered
        ' files in --upd-dir; --fw-ext matches the extensions in the points' Firmware field.
        For Each a In {Path.Combine(Root, "stubs", "stm_board.py"), "--link", Link, "--upd-dir", Path.Combine(Dir, "upd"), "--fw-ext", "DORRERIX217 DORRERIX318", "-q"}
            Start.ArgumentList.Add(a)
        Next
        Board = Process.Start(Start)
        Board.BeginOutputReadLine()
        Board.BeginErrorReadLine()
        ' The link appears once the stub is up; waits at most 10 seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Link), 10000), "board stand-in did not start")

        Manager = New CardsManager With {.PortName = Link}
        ' Managers is shared across tests, so the list is cleared to leave only this test's
        ' manager.
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(Manager)
        Assert.True(Manager.Start())
        ' Static installations from earlier tests are dropped before this one loads installation
        ' 1.
        TestDatabase.ForgetInstallations()
        InstallationsManager.Load(1)

        Listener.Start()
        ' The connect completes from the listen backlog before anything accepts, so Open on the
        ' next line does not deadlock.
        Console = New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port).Client
        ' 200 ms lets Until wake often enough to check its deadline.
        Console.ReceiveTimeout = 200
        Client = Open()
        Until("Your Choice:")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.Close()                                     ' the client stops itself when its peer leaves
        ' Waits up to 5 seconds for the session to unsubscribe, without failing if it does not.
        Threading.SpinWait.SpinUntil(Function() Not Manager.Subscriptors.Contains(Client), 5000)
        Listener.Stop()
        CardsManager.Managers.Remove(Manager)
        Manager.Close()
        ' The stub is killed before the folder is deleted, as it keeps its link and files there.
        Board.Kill()
        Board.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A TelnetClient started on the next connection the listener accepts</summary>
    Private Function Open() As TelnetClient
        ' AcceptSocket blocks until a connection is pending; Start then begins the session that
        ' writes the main menu.
        Dim c As New TelnetClient With {.Channel = Listener.AcceptSocket()}
        c.Start()
        Return c
    End Function

    Private Sub Type(Text As String)
        ' One byte per character by code point; CByte throws for characters above 255, so only
        ' ASCII and Latin-1 text can be typed.
        Console.Send(Text.Select(Function(ch) CByte(AscW(ch))).ToArray())
    End Sub

    ''' <summary>Console text from the end of the last match up to Text, waiting for it</summary>
    Private Function Until(Text As String, Optional Seconds As Integer = 15) As String
        Dim Buffer(4095) As Byte
        Dim Deadline = DateTime.Now.AddSeconds(Seconds)
        ' Loops until Text appears after Cursor or the deadline passes; a receive blocks at most
        ' the socket timeout, after which the loop checks again.
        Do While Screen.IndexOf(Text, Cursor) < 0 AndAlso DateTime.Now < Deadline
            Try
                Dim n = Console.Receive(Buffer)
                ' A read of 0 means the console closed; the assertion below then reports what was
                ' shown.
                If n = 0 Then Exit Do
                ' Each byte becomes the character with that code, mirroring Type.
                Screen &= New String(Buffer.Take(n).Select(Function(b) ChrW(b)).ToArray())
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
            End Try
        Loop
        Dim At = Screen.IndexOf(Text, Cursor)
        Assert.True(At >= 0, $"console never showed '{Text}'; it showed:{vbLf}{Screen.Substring(Cursor)}")
        ' For Screen "menuYour Choice:" with Cursor 0 and Text "Your Choice:", At is 4, Shown is
        ' the first 16 characters and Cursor becomes 16.
        Dim Shown = Screen.Substring(Cursor, At + Text.Length - Cursor)
        Cursor = At + Text.Length
        Return Shown
    End Function

    ''' <summary>Menu 3, RESET: the board answers, and identifies itself, so the points' profiles reach it</summary>
    Private Sub ResetBoard()
        ' Main menu 3 opens the command menu, its command 3 resets the board, and 4 returns to the
        ' main menu.
        Type("3" & vbCrLf)
        Until("Select Command:")
        Type("3" & vbCrLf)
        Until("Reset Accepted by STM. Press enter key to continue...")
        Type("4" & vbCrLf)
        Until("Your Choice:")
    End Sub

    <Fact>
    Public Sub Menu_ListsPointsSendsStmAndSuiCardsToTheBoardAndQuits()
        Type("1" & vbCrLf & "Z" & vbCrLf)                   ' two commands in one chunk
        ' The points' list printed for 1 comes before the reply to Z, so it is all in the returned
        ' text.
        Dim List = Until("<Unknown Command>")
        ' Each line shows Id, BoxId, connector name, @address, VendorModel and, when set, Ver.
        ' with the Firmware field.
        Assert.Contains("1 - CP001 - CP001 left - @1 - M - Ver.2.15#DORRERIX217 DORRERIX318", List)
        Assert.Contains("5 - CP005 - CP005 - @3 - M", List)
        Until("Your Choice:")

        ' The board is reset first so it knows the points before commands are sent to them.
        ResetBoard()
        Type("2" & vbCrLf)
        Until("Select Charge Point:")
        Type("1" & vbCrLf)
        ' Choosing point 1 opens its command prompt; quit returns to the main menu.
        Until("CP-1>>")
        Type("ver" & vbCrLf)
        Until("CP-1: ver -> OK")                            ' the stand-in's SUI answer
        Type("quit" & vbCrLf)
        Until("Your Choice:")

        Type("Q" & vbCrLf)
        ' Q ends the session, so the read returns 0 for the closed connection instead of timing
        ' out.
        Console.ReceiveTimeout = 5000
        Assert.Equal(0, Console.Receive(New Byte(10) {}))
        ' Compared by Id rather than by reference.
        Assert.DoesNotContain(Manager.Subscriptors, Function(s) s.Id = Client.Id)
    End Sub

    <Fact>
    Public Sub SecondSession_IsToldTheConsoleIsBusyAndTheFirstKeepsItsAnswers()
        ' A second connection while the first session is still open; Open accepts it as a new
        ' TelnetClient.
        Using Other As New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port)
            Other.ReceiveTimeout = 5000
            Open()
            Dim Reader As New StreamReader(Other.GetStream())
            ' ReadToEnd only returns once the server closes this connection, bounded by the
            ' 5-second timeout.
            Assert.Contains("Another console session is open", Reader.ReadToEnd())
        End Using
        ' The first session stays subscribed, and ResetBoard shows it still answers.
        Assert.Contains(Client, Manager.Subscriptors)
        ResetBoard()
    End Sub

    <Fact>
    Public Sub ACommandThatFails_LeavesTheSessionAnswering()
        Type("2" & vbCrLf)
        Until("Select Charge Point:")
        Type("99999999999" & vbCrLf)                        ' numeric, but no Integer
        ' Lets the failing input be handled before the next one arrives.
        Threading.Thread.Sleep(500)
        Type("1" & vbCrLf)
        Until("CP-1>>")
    End Sub

    <Fact>
    Public Sub Stop_WithAReceivePendingClosesTheSessionAndTheProgramGoesOn()
        Client.Stop()                                       ' as the server's Stop and the poll timer do
        Console.ReceiveTimeout = 5000
        ' A read of 0 shows Stop closed the connection.
        Assert.Equal(0, Console.Receive(New Byte(10) {}))
        Threading.Thread.Sleep(500)                         ' the aborted receive ends on a pool thread
        Assert.DoesNotContain(Client, Manager.Subscriptors)
    End Sub

    <Fact>
    Public Sub StmFlash_PortTheLibraryCannotOpenIsReportedAndTheBoardLinkComesBack()
        ' galroro_f.bin with the trailer Signer checks: DE AD BE EF, length, checksum, 52-byte text
        Dim Body = Enumerable.Range(0, 3000).Select(Function(i) CByte(i * 7 And &HFF)).ToArray()
        ' The checksum is seeded with the APPLICATION value, and each byte plus 2 is weighted by
        ' its index plus the STM32F4XX value, all mod 2^32; byte 1 is 7, so it adds 9 times (1
        ' plus that value).
        Dim Sum As ULong = Signer.APP_TYPES.APPLICATION
        For i = 0 To Body.Length - 1
            Sum = (Sum + CULng(Body(i) + 2) * CULng(i + Signer.ARQUITECTURES.STM32F4XX)) Mod 4294967296UL
        Next
        ' The 64-byte trailer has the magic at 0, the payload length at 4 and the checksum at 8,
        ' with bytes 12 to 63 left zero for the text.
        Dim Trailer(63) As Byte
        Trailer(0) = &HDE : Trailer(1) = &HAD : Trailer(2) = &HBE : Trailer(3) = &HEF
        BitConverter.GetBytes(CUInt(Body.Length)).CopyTo(Trailer, 4)
        ' CUInt cannot overflow, as the Mod keeps Sum below 2^32.
        BitConverter.GetBytes(CUInt(Sum)).CopyTo(Trailer, 8)
        File.WriteAllBytes(Path.Combine(Dir, "galroro_f.bin"), Body.Concat(Trailer).ToArray())

        ' Main menu 4 requests the board's firmware update from galroro_f.bin.
        Type("4" & vbCrLf)
        Until("Request Update Fimware Accepted by STM. Starting Process...")
        ' GenIODevice opens only ports the system lists, which a pty is not
        Until($"<ERROR: Port {Manager.PortName} cannot be opened>", 20)
        ' After the error the console waits for enter, then the menu returns and ResetBoard shows
        ' the board still answers on its link.
        Until("Press enter key to continue...")
        Type(vbCrLf)
        Until("Your Choice:")
        ResetBoard()
    End Sub

    <Fact>
    Public Sub BaremetalUpdate_SendsEveryPageToThePointsThatAnswerAndEndsWhenTheBoardConfirmsEachStep()
        ' The 217 profile names fw217.bin, version 2.17 and section 1, all in the firmware folder.
        File.WriteAllText(Path.Combine(Dir, "dorrerix217.pfl"), "filename=""fw217.bin""" & vbLf & "fileversion=""2.17""" & vbLf & "section=""1""" & vbLf)
        Dim Firmware = Enumerable.Range(0, 1300).Select(Function(i) CByte(i * 13 And &HFF)).ToArray()
        File.WriteAllBytes(Path.Combine(Dir, "fw217.bin"), Firmware)
        ResetBoard()
        Board.StandardInput.WriteLine("offline 5")          ' CP005 stops answering: it is left out
        ' After 5 the console shows another menu ending in "Your Choice:"; each later answer waits
        ' for the next question ending in "?".
        For Each Answer In {"5", "1", "Y", "Y"}
            Type(Answer & vbCrLf)
            Until(If(Answer = "5", "Your Choice:", "?"))
        Next
        Type("Y" & vbCrLf)
        Dim Progress = Until("<< PROCESS FINISHED >>", 30)
        Assert.Contains("Package 3 of 3 Sent.", Progress)
        ' The 1300 bytes are i*13 And 255: each of the 5 blocks of 256 sums to 32640 and the last
        ' 20 bytes sum to 2470, 165670 in all, 0x28726. On a little-endian host the bytes are 26
        ' 87 02 00, and Hex drops leading zeros, giving "Checksum Rx: 268720".
        Dim Sum = BitConverter.GetBytes(Firmware.Sum(Function(b) CInt(b)))     ' what the board added up from the pages it got
        Assert.Contains($"Checksum Rx: {Hex(Sum(0))}{Hex(Sum(1))}{Hex(Sum(2))}{Hex(Sum(3))}", Progress)
        ' CP005 was set offline, so it is named by BoxId and address and dropped while point 1
        ' updates.
        Assert.Contains("Charge Point CP005 / 3 reports error or timed out. Will be ignored on update process.", Progress)
        Assert.Contains("Charge Point 1 Updated Successfully", Progress)
        Assert.DoesNotContain("Charge Point 3 Updated", Progress)
    End Sub

    <Fact>
    Public Sub LinuxUpdate_DeliversTheFileBlockByBlockAndEndsWhenEachBlockIsConfirmed()
        Dim Body = Enumerable.Range(0, 5000).Select(Function(i) CByte(i * 7 And &HFF)).ToArray()
        File.WriteAllBytes(Path.Combine(Dir, "cp318.tar.gz"), Body)
        ' The 318 profile points at the archive in Dir and names the remote folder, GZ compression
        ' and version 3.18.
        File.WriteAllText(Path.Combine(Dir, "dorrerix318.pfl"), $"localpath=""{Dir}""{vbLf}remotepath=""/opt/cp""{vbLf}filename=""cp318.tar.gz""{vbLf}compression=GZ{vbLf}fileversion=""3.18""{vbLf}")
        ResetBoard()
        ' Menu 9 starts this update; the answers follow the same prompt pattern as the baremetal
        ' test.
        For Each Answer In {"9", "1", "N", "Y"}
            Type(Answer & vbCrLf)
            Until(If(Answer = "9", "Your Choice:", "?"))
        Next
        Type("Y" & vbCrLf)
        ' Matched without the closing marks, unlike the baremetal test.
        Dim Progress = Until("<< PROCESS FINISHED", 30)
        Assert.Contains("Package 3 of 3 Sent.", Progress)
        Assert.Contains("Charge Point 3 Updated Successfully", Progress)
        Dim Received = Path.Combine(Dir, "upd", "cp318.tar.gz")           ' kept by the stand-in on FILE_UPDATE
        ' Waits up to 5 seconds for the stub to finish writing; the assertion below then compares
        ' every byte.
        Threading.SpinWait.SpinUntil(Function() File.Exists(Received) AndAlso New FileInfo(Received).Length = Body.Length, 5000)
        Assert.Equal(Body, File.ReadAllBytes(Received))
    End Sub
End Class
