''' <summary>
''' Operating system tasks: the clock, the machine's addresses, the database, the STM firmware,
''' the program's own update and diagnostics.
''' Setting the clock and rebooting run the commands `date` and `reboot` found on PATH.
''' </summary>
Public Class LinuxManager
    Public Enum STM_UPDATE_STATES
        FILE_IS_MISSING
        BAD_ARGUMENTS
        [ERROR]
        SUCCESS
    End Enum

    Private Const STM_FIRMWARE As String = "galroro_f.bin"

    ''' <summary>False until the clock has been set from the STM board or the web</summary>
    Public Shared DateTimeIsValid As Boolean

    ''' <summary>ftp:// location of the next firmware, set by OCPP UpdateFirmware; Nothing when none is pending</summary>
    Private Shared FTPLocation As String

    ''' <summary>
    ''' Value is either the STM identification name holding TS[yyyyMMddHHmmss] (CardsManager) or a
    ''' bare yyyyMMddHHmmss (WebToSTM). The system clock is set with `date -s`.
    ''' </summary>
    Public Shared Sub UpdateTime(Value As String)
        Dim Start = Value.IndexOf("TS[")
        If Start >= 0 Then Value = Value.Substring(Start + 3).Split("]"c)(0)
        Dim Time As Date
        If Not Date.TryParseExact(Value, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Time) Then
            Log.Error($"Invalid date and time {Value}")
            Exit Sub
        End If
        RunCommand("date", "-s", Time.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>The machine's IPv4 addresses, loopback included</summary>
    Public Shared Function GetIPAddress() As List(Of Net.IPAddress)
        Return Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
            SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).Select(Function(u) u.Address).
            Where(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToList()
    End Function

    ''' <summary>
    ''' A database uploaded into FirmwarePath under the live database's file name replaces the live
    ''' one before the migrations open it. Nothing pending leaves the live database as it is.
    ''' </summary>
    Public Shared Sub ApplyDatabase()
        Dim Live = New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder(DataStore.Models.puntsContext.SqliteConnectionString).DataSource
        Dim Pending = IO.Path.Combine(Settings.FirmwarePath, IO.Path.GetFileName(Live))
        If Not IO.File.Exists(Pending) OrElse IO.Path.GetFullPath(Pending) = IO.Path.GetFullPath(Live) Then Exit Sub
        IO.File.Move(Pending, Live, True)
        Log.Warn($"Database {Live} replaced by {Pending}")
    End Sub

    ''' <summary>
    ''' Silent form of telnet menu 4 (TelnetClient.UpdateSTMFirmware), run at start: FirmwarePath's
    ''' galroro_f.bin, if its signature holds, is flashed through the serial server's port once the
    ''' board accepts UPLOAD_STM_FIRM (ERROR without its answer in 10 s) and then
    ''' renamed to galroro_f.bin.done, so the next start does not flash it again. Returns when the
    ''' upload ends; the caller then reopens the card channels.
    ''' </summary>
    Public Shared Function UpdateSTMInSilence() As STM_UPDATE_STATES
        Dim Firmware = IO.Path.Combine(Settings.FirmwarePath, STM_FIRMWARE)
        If Not IO.File.Exists(Firmware) Then Return STM_UPDATE_STATES.FILE_IS_MISSING
        If Signer.ValidateSignature(Signer.APP_TYPES.APPLICATION, Signer.ARQUITECTURES.STM32F4XX, Firmware) <> Signer.ERRORS.NO_ERROR OrElse
            CardsManager.Managers.Count = 0 OrElse CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER) Is Nothing Then
            Log.Error($"STM firmware {Firmware} not flashed: bad signature or no serial server")
            Return STM_UPDATE_STATES.BAD_ARGUMENTS
        End If

        GenIOMobilLib.Globals.Log = NLog.LogManager.GetCurrentClassLogger()
        Dim Manager = CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER)
        Dim Accepted As New Threading.ManualResetEventSlim              'As menu 4: the board's answer arrives on the link, still open
        Dim OnAnswer As ICardsChannel.OnCardReceivedEventHandler = Sub(s, Payload)
                                                                       Dim Answer As New CardSTMAnswer
                                                                       If Payload(0) = Card.CARD_TYPES.STM_ANSWER AndAlso Answer.DecodeBin(Payload) AndAlso Answer.Action = CardSTMAnswer.ACTIONS.UPLOAD_STM_FIRM Then Accepted.Set()
                                                                   End Sub
        AddHandler Manager.Channel.OnCardReceived, OnAnswer
        Manager.SendCard(New CardSTMCommand With {.Owner = Card.GALRORO_OWNER, .TicketId = TicketManager.GetTicket, .Action = CardSTMCommand.ACTIONS.UPLOAD_STM_FIRM, .Payload = New List(Of Byte)})
        Dim Answered = Accepted.Wait(10000)
        RemoveHandler Manager.Channel.OnCardReceived, OnAnswer
        If Answered Then Threading.Thread.Sleep(4000)
        Manager.Close()
        Dim Dev As New GenIOMobilLib.GenIODevice
        Dev.SetCommAndBauds(Manager.PortName, 115200)
        Dim Upload As New GenIOMobilLib.SectionUploadProcess(Dev, Firmware, CInt(New IO.FileInfo(Firmware).Length), 0)
        Dim Finished As New Threading.ManualResetEventSlim
        AddHandler Upload.OnProcessFinished, Sub(s) Finished.Set()
        Dim Result = STM_UPDATE_STATES.ERROR
        If Answered AndAlso Upload.Start() Then
            Finished.Wait()
            ' Every packet acknowledged; a refused section, a signature refused by the board or a
            ' timeout ends short of that.
            If Upload.MaxProgress > 0 AndAlso Upload.Progress = Upload.MaxProgress Then Result = STM_UPDATE_STATES.SUCCESS
        End If
        Dev.Close()
        If Result = STM_UPDATE_STATES.SUCCESS Then IO.File.Move(Firmware, Firmware & ".done", True)
        Log.Warn($"STM firmware {Firmware} update: {Result}")
        Return Result
    End Function

    ''' <summary>
    ''' Downloads the firmware at the location OCPP UpdateFirmware gave into FirmwarePath's
    ''' galroro_f.bin, which the next start flashes. False when no location is pending or the
    ''' download fails (the location is then kept for the next hourly check).
    ''' </summary>
    Public Shared Function GetFTPFirmware() As Boolean
        If String.IsNullOrEmpty(FTPLocation) Then Return False
        Try
            Dim Location As New Uri(FTPLocation)
            Using Client = FTPClient(Location)
                If Client.DownloadFile(IO.Path.Combine(Settings.FirmwarePath, STM_FIRMWARE), Uri.UnescapeDataString(Location.AbsolutePath)) <> FluentFTP.FtpStatus.Success Then Return False
            End Using
            FTPLocation = Nothing
            Return True
        Catch ex As Exception
            Log.Error($"Can't download firmware from {FTPLocation}. Cause: {ex.Message}")
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>Checks the downloaded firmware's signature; a file that fails is deleted</summary>
    Public Shared Function ValidateFirmware() As Boolean
        Dim Firmware = IO.Path.Combine(Settings.FirmwarePath, STM_FIRMWARE)
        If IO.File.Exists(Firmware) AndAlso Signer.ValidateSignature(Signer.APP_TYPES.APPLICATION, Signer.ARQUITECTURES.STM32F4XX, Firmware) = Signer.ERRORS.NO_ERROR Then Return True
        Log.Error($"Firmware {Firmware} refused: bad signature")
        IO.File.Delete(Firmware)
        Return False
    End Function

    Public Shared Sub Reboot()
        Log.Warn("Rebooting")
        RunCommand("reboot")
    End Sub

    ''' <summary>
    ''' Keeps the ftp:// location (user:password@host:port/path of the file) and has the firmware
    ''' check (Installation.GetFirmwareUpdate) run at RetrieveDate.
    ''' </summary>
    Public Shared Sub SetFTPFromOCPP(Location As String, RetrieveDate As Date)
        FTPLocation = Location
        Installation.UpdStart = RetrieveDate.ToLocalTime()
        Log.Info($"Firmware update from {Location} at {Installation.UpdStart}")
    End Sub

    ''' <summary>
    ''' Zips the log files into diagnostics_yyyyMMddHHmmss.zip and uploads it into the ftp:// folder
    ''' Location. Returns the file name, or "" on failure.
    ''' </summary>
    Public Shared Function SendDiagnostics(Location As String) As String
        Dim Name = $"diagnostics_{DateTime.Now:yyyyMMddHHmmss}.zip"
        Dim Zip = IO.Path.Combine(IO.Path.GetTempPath(), Name)
        Try
            Using Archive = IO.Compression.ZipFile.Open(Zip, IO.Compression.ZipArchiveMode.Create)
                For Each f In IO.Directory.GetFiles(LoggerManager.LogPath, "*.log")
                    Using Source As New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), Target = Archive.CreateEntry(IO.Path.GetFileName(f)).Open()
                        Source.CopyTo(Target)
                    End Using
                Next
            End Using
            Dim Folder As New Uri(Location)
            Using Client = FTPClient(Folder)
                If Client.UploadFile(Zip, Uri.UnescapeDataString(Folder.AbsolutePath).TrimEnd("/"c) & "/" & Name) <> FluentFTP.FtpStatus.Success Then Return ""
            End Using
            Return Name
        Catch ex As Exception
            Log.Error($"Can't send diagnostics to {Location}. Cause: {ex.Message}")
            Log.Error(ex)
            Return ""
        Finally
            IO.File.Delete(Zip)
        End Try
    End Function

    ''' <summary>Connected client for an ftp:// location; user and password come from the location, else anonymous</summary>
    Private Shared Function FTPClient(Location As Uri) As FluentFTP.FtpClient
        Dim User = Location.UserInfo.Split(":"c)
        Dim Credentials As New Net.NetworkCredential("anonymous", "anonymous")
        If Location.UserInfo <> "" Then Credentials = New Net.NetworkCredential(Uri.UnescapeDataString(User(0)), If(User.Length > 1, Uri.UnescapeDataString(User(1)), ""))
        Dim Client As New FluentFTP.FtpClient(Location.Host, Credentials, Location.Port)
        Client.Connect()
        Return Client
    End Function

    ''' <summary>Runs a command found on PATH and waits for it; False when it fails to run or exits non-zero</summary>
    Private Shared Function RunCommand(Command As String, ParamArray Args() As String) As Boolean
        Try
            Using p = Diagnostics.Process.Start(Command, Args)
                p.WaitForExit()
                If p.ExitCode <> 0 Then Log.Error($"{Command} exited with {p.ExitCode}")
                Return p.ExitCode = 0
            End Using
        Catch ex As Exception
            Log.Error($"Can't run {Command}. Cause: {ex.Message}")
            Return False
        End Try
    End Function
End Class
