Imports System.IO
Imports BriroRo
Imports Xunit

''' <summary>
''' LinuxManager's jobs. `date` and `reboot` come from stubs/bin, put first on PATH here, and record
''' their calls in STUBS_LOG. The FTP tests need stubs/ftp_server.sh's server on 127.0.0.1:2121.
''' </summary>
<Collection("LinuxManager")>
Public Class LinuxManagerTests
    Implements IDisposable

    Private Const FTP As String = "ftp://emftp:emftp@127.0.0.1:2121"
    Private ReadOnly Dir As String = Directory.CreateTempSubdirectory("em-linux").FullName
    Private ReadOnly StubsLog As String = Path.Combine(Dir, "stubs.log")
    Private ReadOnly Stubs As String

    Public Sub New()
        Stubs = Path.Combine(AppContext.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(Stubs, "stubs", "bin"))
            Stubs = Path.GetDirectoryName(Stubs)
        Loop
        Stubs = Path.Combine(Stubs, "stubs", "bin")
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Stubs & ":") Then
            Environment.SetEnvironmentVariable("PATH", Stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        Environment.SetEnvironmentVariable("STUBS_LOG", StubsLog)
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("tests")
        Settings.FirmwarePath = Dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A body followed by the trailer Signer checks: DE AD BE EF, length, checksum, 52-byte text</summary>
    Private Shared Function Signed(Body As Byte()) As Byte()
        Dim Sum As ULong = Signer.APP_TYPES.APPLICATION
        For i = 0 To Body.Length - 1
            Sum = (Sum + CULng(Body(i) + 2) * CULng(i + Signer.ARQUITECTURES.STM32F4XX)) Mod 4294967296UL
        Next
        Dim Trailer(63) As Byte
        Trailer(0) = &HDE : Trailer(1) = &HAD : Trailer(2) = &HBE : Trailer(3) = &HEF
        BitConverter.GetBytes(CUInt(Body.Length)).CopyTo(Trailer, 4)
        BitConverter.GetBytes(CUInt(Sum)).CopyTo(Trailer, 8)
        Return Body.Concat(Trailer).ToArray()
    End Function

    Private Shared ReadOnly Body As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i * 7 And &HFF)).ToArray()

    Private Shared Function Server() As FluentFTP.FtpClient
        Dim Reachable = True
        Try
            Using c As New Net.Sockets.TcpClient("127.0.0.1", 2121)
            End Using
        Catch ex As Net.Sockets.SocketException
            Reachable = False
        End Try
        Skip.IfNot(Reachable, "FTP server not reachable on 127.0.0.1:2121: run stubs/ftp_server.sh first")
        Dim Client As New FluentFTP.FtpClient("127.0.0.1", "emftp", "emftp", 2121)
        Client.Connect()
        Return Client
    End Function

    <Fact>
    Public Sub UpdateTime_SetsTheClockFromTheCardNameAndFromTheWebForm()
        LinuxManager.UpdateTime("IO485 VER[1.00] TS[20250102030405]" & New String(vbNullChar, 4))
        LinuxManager.UpdateTime("20250607080910")
        LinuxManager.UpdateTime("TS[2025]")
        Assert.Equal({"date -s 2025-01-02 03:04:05", "date -s 2025-06-07 08:09:10"}, File.ReadAllLines(StubsLog))
    End Sub

    <Fact>
    Public Sub GetIPAddress_HoldsThisMachinesIPv4Addresses()
        Dim List = LinuxManager.GetIPAddress()
        Assert.Contains(Net.IPAddress.Loopback, List)
        For Each a In List
            Assert.Equal(Net.Sockets.AddressFamily.InterNetwork, a.AddressFamily)
            ' Only an address of this machine can be bound.
            Using s As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                s.Bind(New Net.IPEndPoint(a, 0))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ValidateFirmware_KeepsASignedFileAndDeletesAnUnsignedOne()
        Dim Firmware = Path.Combine(Dir, "galroro_f.bin")
        File.WriteAllBytes(Firmware, Signed(Body))
        Assert.True(LinuxManager.ValidateFirmware())
        Dim Bad = Signed(Body)
        Bad(10) = Bad(10) Xor 1
        File.WriteAllBytes(Firmware, Bad)
        Assert.False(LinuxManager.ValidateFirmware())
        Assert.False(File.Exists(Firmware))
    End Sub

    <Fact>
    Public Sub UpdateSTMInSilence_MissingOrBadlySignedFileFlashesNothing()
        Assert.Equal(LinuxManager.STM_UPDATE_STATES.FILE_IS_MISSING, LinuxManager.UpdateSTMInSilence())
        File.WriteAllBytes(Path.Combine(Dir, "galroro_f.bin"), Body)
        Assert.Equal(LinuxManager.STM_UPDATE_STATES.BAD_ARGUMENTS, LinuxManager.UpdateSTMInSilence())
    End Sub

    <Fact>
    Public Sub UpdateSTMInSilence_AsksTheBoardFirstThenEndsInErrorOnAPortTheLibraryCannotOpenAndKeepsTheFile()
        Dim Firmware = Path.Combine(Dir, "galroro_f.bin")
        File.WriteAllBytes(Firmware, Signed(Body))
        Dim Link = Path.Combine(Dir, "stm"), BoardLog = Path.Combine(Dir, "board.log")
        Dim Board = Process.Start(New ProcessStartInfo("python3", {Path.Combine(Stubs, "..", "stm_board.py"), "--link", Link, "--log", BoardLog, "-q"}) With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Link), 10000), "board stand-in did not start")
        Dim Manager As New CardsManager With {.PortName = Link}
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(Manager)
        Try
            Assert.True(Manager.Start())
            ' GenIODevice opens only ports the system lists, which the board's pty is not
            Assert.Equal(LinuxManager.STM_UPDATE_STATES.ERROR, LinuxManager.UpdateSTMInSilence())
            Assert.True(File.Exists(Firmware))
            Assert.Matches("RX STM_COMMAND owner=254 .* UPLOAD_STM_FIRM", File.ReadAllText(BoardLog))
        Finally
            CardsManager.Managers.Remove(Manager)
            Board.Kill()
            Board.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub ApplyDatabase_ReplacesTheLiveDatabaseOnlyWhenOneIsPending()
        Dim Live = Path.Combine(Directory.CreateDirectory(Path.Combine(Dir, "db")).FullName, "punts.db")
        DataStore.Models.puntsContext.SqliteConnectionString = $"Data Source={Live}"
        File.WriteAllText(Live, "live")
        LinuxManager.ApplyDatabase()
        Assert.Equal("live", File.ReadAllText(Live))
        File.WriteAllText(Path.Combine(Dir, "punts.db"), "uploaded")
        LinuxManager.ApplyDatabase()
        Assert.Equal("uploaded", File.ReadAllText(Live))
        Assert.False(File.Exists(Path.Combine(Dir, "punts.db")))
    End Sub

    <SkippableFact>
    Public Sub FTPFirmware_DownloadsTheOCPPLocationValidatesAndReboots()
        Using Client = Server()
            Client.UploadBytes(Signed(Body), "/fw/galroro_f.bin", FluentFTP.FtpRemoteExists.Overwrite, True)
            Client.UploadBytes(Body, "/fw/unsigned.bin", FluentFTP.FtpRemoteExists.Overwrite, True)
        End Using
        Assert.False(LinuxManager.GetFTPFirmware())
        Dim RetrieveDate = Date.UtcNow.AddMinutes(5)
        LinuxManager.SetFTPFromOCPP($"{FTP}/fw/galroro_f.bin", RetrieveDate)
        Assert.Equal(RetrieveDate.ToLocalTime(), Installation.UpdStart.Value)
        Assert.True(LinuxManager.GetFTPFirmware())
        Assert.Equal(Signed(Body), File.ReadAllBytes(Path.Combine(Dir, "galroro_f.bin")))
        Assert.True(LinuxManager.ValidateFirmware())
        LinuxManager.Reboot()
        Assert.Equal({"reboot "}, File.ReadAllLines(StubsLog))
        ' Fetched once; then nothing is pending.
        Assert.False(LinuxManager.GetFTPFirmware())

        LinuxManager.SetFTPFromOCPP($"{FTP}/fw/unsigned.bin", Date.UtcNow)
        Assert.True(LinuxManager.GetFTPFirmware())
        Assert.False(LinuxManager.ValidateFirmware())
        Installation.UpdStart = Nothing
    End Sub

    <SkippableFact>
    Public Sub SendDiagnostics_UploadsTheLogsAndNamesTheFile()
        Dim Logs = Directory.CreateDirectory(Path.Combine(Dir, "logs")).FullName
        File.WriteAllText(Path.Combine(Logs, "2025-01-01.log"), "old entry")
        LoggerManager.Start(Logs & "/${shortdate}.log", "error", "", "")
        Try
            Using Client = Server()
                Client.CreateDirectory("/diag")
                Dim Name = LinuxManager.SendDiagnostics($"{FTP}/diag/")
                Assert.Matches("^diagnostics_\d{14}\.zip$", Name)
                Dim Zip As Byte() = Nothing
                Assert.True(Client.DownloadBytes(Zip, $"/diag/{Name}"))
                Using Archive As New Compression.ZipArchive(New MemoryStream(Zip))
                    Assert.Equal("old entry", New StreamReader(Archive.GetEntry("2025-01-01.log").Open()).ReadToEnd())
                End Using
            End Using
            Assert.Equal("", LinuxManager.SendDiagnostics("ftp://127.0.0.1:1/diag/"))
        Finally
            NLog.LogManager.Configuration = Nothing
        End Try
    End Sub
End Class
