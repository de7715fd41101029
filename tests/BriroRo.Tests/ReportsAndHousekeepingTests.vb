Imports BriroRo
Imports DataStore.Models
Imports Renci.SshNet
Imports Xunit

''' <summary>
''' The daily statistics report (CSV sent by SFTP), the log files and the hourly database cleaning,
''' on a database made with DataStore's schema. The SFTP server is the sshd that
''' stubs/sftp_server.sh starts: EM_SFTP_HOST, EM_SFTP_PORT, EM_SFTP_USER and EM_SFTP_PASSWORD, or
''' the script's own values 127.0.0.1:2222, emreport / emreport-pass.
''' </summary>
<Collection("installations")>
Public Class ReportsAndHousekeepingTests
    Implements IDisposable

    ''' <summary>
    ''' Each SFTP setting comes from its environment variable when that is set, else from the stub
    ''' script's own value; CInt throws at type load if EM_SFTP_PORT is not a number.
    ''' </summary>
    Private Shared ReadOnly SftpHost As String = If(Environment.GetEnvironmentVariable("EM_SFTP_HOST"), "127.0.0.1")
    Private Shared ReadOnly SftpPort As Integer = CInt(If(Environment.GetEnvironmentVariable("EM_SFTP_PORT"), "2222"))
    Private Shared ReadOnly SftpUser As String = If(Environment.GetEnvironmentVariable("EM_SFTP_USER"), "emreport")
    Private Shared ReadOnly SftpPassword As String = If(Environment.GetEnvironmentVariable("EM_SFTP_PASSWORD"), "emreport-pass")

    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test gets its own temporary folder, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("em-reports-").FullName
    ''' <summary>
    ''' Now is fixed once per test, so the rows written by Site and the lines expected by Summary
    ''' and the asserts are built from the same instant.
    ''' </summary>
    Private ReadOnly Now As Date = Date.Now

    ''' <summary>
    ''' Common.Log is shared, so it is only set here when no other code has set it already.
    ''' </summary>
    Shared Sub New()
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("tests")
    End Sub

    ''' <summary>
    ''' Times are stored as text, and the expected report lines use this same format; for example,
    ''' At(-1, 30) is thirty minutes past this moment yesterday.
    ''' </summary>
    Private Function At(Days As Integer, Optional Minutes As Integer = 0) As String
        Return Now.AddDays(Days).AddMinutes(Minutes).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Installation 1 with two OCPP-J points: CP001 (connectors 1 "CP001 left", 2 "CP001 right") and
    ''' CP002. Charges 101 and 102 of the last two days (102 with two meter values, events 1 and 2),
    ''' 103 ten days ago.
    ''' </summary>
    Private Function Site() As Installation
        ' Pooling=False keeps no pooled connection holding punts.db open, so Dispose can delete
        ' the folder.
        puntsContext.SqliteConnectionString = $"Data Source={IO.Path.Combine(Folder, "punts.db")};Pooling=False"
        ' The database file is new for each test, so Migrate builds the whole schema on it.
        Call New DbMigrations().Migrate()
        Using Db As New puntsContext
            Db.Installations.Add(New Installations With {.InstallationId = 1, .Name = "Site", .Power = 63, .LimitPower = 63,
                .Connection = "TRIPHASIC", .MaxPowerFactor = 100, .MinPowerFactor = 10})
            Db.SaveChanges()
            For Each Box In {"CP001", "CP002"}
                ' Point CP001 gets Id 1 and CP002 gets Id 2.
                Db.Points.Add(New Points With {.Id = If(Box = "CP001", 1, 2), .BoxId = Box, .InstallationId = 1, .Channel = 1,
                    .Protocol = "DORRERIX", .PollingInterval = 2500, .MaxBoxCurrent = 32, .Enabled = True})
            Next
            Db.SaveChanges()
            Db.Connectors.Add(New Connectors With {.BoxId = "CP001", .ConnectorId = 1, .Name = "CP001 left", .Connection = "R", .MinCurrentSetpoint = 6, .MaxCurrentSetpoint = 32})
            Db.Connectors.Add(New Connectors With {.BoxId = "CP001", .ConnectorId = 2, .Name = "CP001 right", .Connection = "S", .MinCurrentSetpoint = 6, .MaxCurrentSetpoint = 32})
            Db.Connectors.Add(New Connectors With {.BoxId = "CP002", .ConnectorId = 1, .Name = "CP002", .Connection = "T", .MinCurrentSetpoint = 6, .MaxCurrentSetpoint = 32})
            Db.Transactions.Add(New Transactions With {.TransactionId = 101, .BoxId = "CP001", .Connector = 1, .Tag = "TAG-A", .From = At(-2), .To = At(-2, 60), .Energy = 5000})
            Db.Transactions.Add(New Transactions With {.TransactionId = 102, .BoxId = "CP001", .Connector = 2, .Tag = "TAG-B", .From = At(-1), .To = At(-1, 60), .Energy = 7000})
            Db.Transactions.Add(New Transactions With {.TransactionId = 103, .BoxId = "CP002", .Connector = 1, .Tag = "TAG-C", .From = At(-10), .To = At(-10, 60), .Energy = 9000})
            ' Event 1 gives power 3680 and energy 3500 at 30 minutes past yesterday; event 2 gives
            ' power 0 and energy 7000 at 60 minutes past. These are the two M lines of the
            ' detailed report.
            For Each Ev In {1, 2}
                Db.Events.Add(New Events With {.Id = Ev, .BoxId = "CP001", .Event = "METER_VALUES", .Connector = 2, .Timestamp = At(-1, 30 * Ev)})
                Db.MeterValues.Add(New MeterValues With {.EventId = Ev, .BoxId = "CP001", .Connector = 2, .TransactionId = 102,
                    .Power = If(Ev = 1, 3680, 0), .Energy = 3500 * Ev, .Timestamp = At(-1, 30 * Ev)})
            Next
            Db.SaveChanges()
        End Using
        ' The cached installations are dropped first, so Load(1) reads the rows just written.
        TestDatabase.ForgetInstallations()
        InstallationsManager.Load(1)
        ' StatisticsManager is configured through shared fields, and reports are built for
        ' installation 1.
        StatisticsManager.InstallationId = 1
        ' Keeps the firmware check of a Linux minute (TestSFTP runs the minute) off.
        Installation.UpdStart = Date.MaxValue
        Return InstallationsManager.Installations(1)
    End Function

    ''' <summary>
    ''' Charge 103, from ten days ago, is left out because every caller asks for the last seven
    ''' days. Each data line ends with ";". Without energy, both the ENERGY header and the value are
    ''' dropped.
    ''' </summary>
    Private Function Summary(WithEnergy As Boolean) As String()
        Return {"TRANSACTION_ID;BOX_ID;CONNECTOR;NAME;TAG;FROM;TO" & If(WithEnergy, ";ENERGY", ""),
                $"101;CP001;1;CP001 left;TAG-A;{At(-2)};{At(-2, 60)};" & If(WithEnergy, "5000;", ""),
                $"102;CP001;2;CP001 right;TAG-B;{At(-1)};{At(-1, 60)};" & If(WithEnergy, "7000;", "")}
    End Function

    ''' <summary>
    ''' The password is a parameter so that a test can set a wrong one; the host, port and user
    ''' always come from the shared settings.
    ''' </summary>
    Private Shared Sub SetSftp(Password As String)
        StatisticsManager.Host = SftpHost
        StatisticsManager.Port = SftpPort
        StatisticsManager.User = SftpUser
        StatisticsManager.Password = Password
    End Sub

    ''' <summary>The lines of an uploaded report, which is then removed from the server.</summary>
    Private Shared Function Uploaded(Name As String) As String()
        ' The client always logs in with the configured password, whatever SetSftp last set. The
        ' file is deleted so that later tests don't find it.
        Using Client As New SftpClient(SftpHost, SftpPort, SftpUser, SftpPassword), Copy As New IO.MemoryStream
            Client.Connect()
            Client.DownloadFile(Name, Copy)
            Client.DeleteFile(Name)
            ' Trimming the final LF stops Split from giving an empty last line.
            Return Text.Encoding.UTF8.GetString(Copy.ToArray()).TrimEnd(ChrW(10)).Split(ChrW(10))
        End Using
    End Function

    <Fact>
    Public Sub Report_ListsTheChargesOfTheWindow_SummaryDetailedAndWithToroidals()
        Site()
        Dim File = IO.Path.Combine(Folder, "report.csv")
        ' The window runs from seven days ago to Now, so it holds 101 (two days ago) and 102 (one
        ' day ago) but not 103 (ten days ago).
        StatisticsManager.GenerateTransactions(File, Now.AddDays(-7), Now)
        Assert.Equal(Summary(True), IO.File.ReadAllLines(File))

        ' The detailed report lists the T lines first, then one M line per meter value of 102;
        ' name, tag, from and to are left empty on M lines.
        StatisticsManager.GenerateDetailedTransactions(File, Now.AddDays(-7), Now)
        Assert.Equal({"TYPE;TRANSACTION_ID;BOX_ID;CONNECTOR;NAME;TAG;FROM;TO;ENERGY;POWER;TIMESTAMP",
                      $"T;101;CP001;1;CP001 left;TAG-A;{At(-2)};{At(-2, 60)};5000;",
                      $"T;102;CP001;2;CP001 right;TAG-B;{At(-1)};{At(-1, 60)};7000;",
                      $"M;102;CP001;2;;;;;3500;3680;{At(-1, 30)};",
                      $"M;102;CP001;2;;;;;7000;0;{At(-1, 60)};"}, IO.File.ReadAllLines(File))

        ' Any toroidal connector in the installation drops the ENERGY column.
        Using Db As New puntsContext
            ' Find takes the key as (BoxId, ConnectorId). CP002's only charge lies outside the
            ' window, yet the column is still dropped.
            Db.Connectors.Find("CP002", 1).Toroidal = 1
            Db.SaveChanges()
        End Using
        StatisticsManager.GenerateTransactions(File, Now.AddDays(-7), Now)
        Assert.Equal(Summary(False), IO.File.ReadAllLines(File))
    End Sub

    <Fact>
    Public Sub Report_AChargeOfAnUnknownPointKeepsItsOwnLine()
        Site()
        Using Db As New puntsContext
            ' A charge on a point not in the installation, three days ago, which is the earliest
            ' in the window.
            Db.Transactions.Add(New Transactions With {.TransactionId = 100, .BoxId = "CP009", .Connector = 1, .Tag = "TAG-X", .From = At(-3), .To = At(-3, 60), .Energy = 1000})
            Db.SaveChanges()
        End Using
        Dim File = IO.Path.Combine(Folder, "report.csv")
        StatisticsManager.GenerateTransactions(File, Now.AddDays(-7), Now)
        ' Skip(2) passes over the header and the line of charge 100, so the 101 and 102 lines
        ' follow it unchanged; the content of 100's own line is not checked.
        Assert.Equal(Summary(True).Skip(1), IO.File.ReadAllLines(File).Skip(2))
        StatisticsManager.GenerateDetailedTransactions(File, Now.AddDays(-7), Now)
        ' Index 1 holds charge 100's T line, so 101's line sits at index 2.
        Assert.Equal($"T;101;CP001;1;CP001 left;TAG-A;{At(-2)};{At(-2, 60)};5000;", IO.File.ReadAllLines(File)(2))
    End Sub

    <Fact>
    Public Sub Report_IsSentBySftpAndNotKeptLocally()
        Dim Inst = Site()
        Inst.ReportPath = IO.Path.Combine(Folder, "reports")
        Inst.ReportDaysSummary = 7
        SetSftp(SftpPassword)
        ' One call runs one reporting step; its outcome is read from
        ' StatisticsManager.TransactionResult.
        Inst.TestSFTP()

        Dim Result = StatisticsManager.TransactionResult
        Assert.True(Result.IsSuccessfull, Result.TransactionError)
        ' The report was written under ReportPath, and this checks that it was removed after the
        ' upload.
        Assert.Empty(IO.Directory.GetFiles(Inst.ReportPath))
        ' The file on the server has the same name as the local file.
        Assert.Equal(Summary(True), Uploaded(IO.Path.GetFileName(Result.FileName)))
    End Sub

    <Fact>
    Public Sub Report_RefusedLoginIsAFailedSendRetriedAfterFifteenMinutes()
        Dim Inst = Site()
        Inst.ReportPath = Folder
        Inst.ReportDaysSummary = 7
        Inst.ReportDetailed = True
        SetSftp("wrong-" & SftpPassword)
        Inst.TestSFTP()

        Dim Result = StatisticsManager.TransactionResult
        Assert.False(Result.IsSuccessfull)
        Assert.Contains("Permission denied", Result.TransactionError)
        ' Only *.csv is checked because punts.db also lives in Folder.
        Assert.Empty(IO.Directory.GetFiles(Folder, "*.csv"))

        SetSftp(SftpPassword)
        ' Even with the right password, the next fifteen calls don't send; the sixteenth does.
        ' Result was fetched once, so these checks read the object that TransactionResult returned
        ' at the first failure.
        For Waited = 1 To 15
            Inst.TestSFTP()
            Assert.False(Result.IsSuccessfull)
        Next
        Inst.TestSFTP()
        Assert.True(Result.IsSuccessfull, Result.TransactionError)
        ' ReportDetailed makes the report detailed: the header, two T lines and two M lines give 5
        ' lines.
        Assert.Equal(5, Uploaded(IO.Path.GetFileName(Result.FileName)).Length)
    End Sub

    <Fact>
    Public Sub LoggerManager_ClearKeepsTheLogsOfTheLast15Days()
        Dim Logs = IO.Path.Combine(Folder, "logs")
        ' ${shortdate} is NLog's date as yyyy-MM-dd, so each day logs to its own file.
        LoggerManager.Start(IO.Path.Combine(Logs, "${shortdate}.log"), "info", "", "")
        Common.Log.Info("today")
        NLog.LogManager.Flush()
        ' Kept holds today's file (created by the log call), the file from exactly 15 days ago,
        ' and em.log, whose name is not a date.
        Dim Kept = {Now.ToString("yyyy-MM-dd") & ".log", Now.AddDays(-15).ToString("yyyy-MM-dd") & ".log", "em.log"}
        ' The file from 16 days ago and the 2020 file must be removed; Kept(1) and Kept(2) are
        ' created here as empty files.
        For Each Name In {Kept(1), Kept(2), Now.AddDays(-16).ToString("yyyy-MM-dd") & ".log", "2020-01-01.log"}
            IO.File.WriteAllText(IO.Path.Combine(Logs, Name), "")
        Next
        LoggerManager.Clear()
        ' Both lists are sorted because GetFiles gives no set order.
        Assert.Equal(Kept.OrderBy(Function(n) n), IO.Directory.GetFiles(Logs).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(n) n))

        ' A file name without "$" in a folder not made yet: Clear has nothing to remove.
        Dim Plain = IO.Path.Combine(Folder, "plain", "em.log")
        ' The folder does not exist yet, and Clear must not fail on it; the later log call creates
        ' the file.
        LoggerManager.Start(Plain, "error", "", "")
        LoggerManager.Clear()
        Common.Log.Error("written")
        NLog.LogManager.Flush()
        Assert.True(IO.File.Exists(Plain))
    End Sub

    <Fact>
    Public Sub LoggerManager_TcpTargetDeliversLines()
        ' Port 0 lets the system choose a free port, which is then passed to the logger.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Dim Port = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
            LoggerManager.Start(IO.Path.Combine(Folder, "${shortdate}.log"), "info", "127.0.0.1", Port.ToString())
            Common.Log.Info("to the listener")
            ' Accept starts after the log call; the listener is already started, so a connection
            ' made earlier waits in its backlog.
            Dim Accept = Listener.AcceptTcpClientAsync()
            Assert.True(Accept.Wait(10000))
            Using Client = Accept.Result, Reader As New IO.StreamReader(Client.GetStream())
                Client.ReceiveTimeout = 10000
                ' Only the end of the line is checked, so the layout's prefix may be anything.
                Assert.EndsWith("Info: to the listener", Reader.ReadLine())
            End Using
        Finally
            ' Finally stops the listener even when an assert fails.
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CleanDB_RemovesOnlyRowsOlderThanPersistenceDataDays()
        Dim Inst = Site()
        Using Db As New puntsContext
            ' Events 3 and 4 are 40 days old; event 5 is 29 days old.
            Db.Events.Add(New Events With {.Id = 3, .BoxId = "CP002", .Event = "METER_VALUES", .Connector = 1, .Timestamp = At(-40)})
            Db.Events.Add(New Events With {.Id = 4, .BoxId = "CP002", .Event = "STATUS_NOTIFICATION", .Connector = 1, .Timestamp = At(-40)})
            Db.Events.Add(New Events With {.Id = 5, .BoxId = "CP002", .Event = "STATUS_NOTIFICATION", .Connector = 1, .Timestamp = At(-29)})
            Db.MeterValues.Add(New MeterValues With {.EventId = 3, .BoxId = "CP002", .Connector = 1, .TransactionId = 90, .Energy = 100, .Timestamp = At(-40)})
            Db.ConnectorsState.Add(New ConnectorsState With {.EventId = 4, .BoxId = "CP002", .Connector = 1, .Status = "Available", .ErrorCode = "NoError"})
            Db.ConnectorsState.Add(New ConnectorsState With {.EventId = 5, .BoxId = "CP002", .Connector = 1, .Status = "Available", .ErrorCode = "NoError"})
            ' Charge 90 ended 40 days ago, and meter value 3 belongs to it.
            Db.Transactions.Add(New Transactions With {.TransactionId = 90, .BoxId = "CP002", .Connector = 1, .From = At(-41), .To = At(-40), .Energy = 100})
            Db.SaveChanges()
        End Using
        ' With 30 days, everything from 40 days ago goes (charge 90, events 3 and 4 and their
        ' rows), while event 5 (29 days) and charges 101 to 103 (at most 10 days) stay.
        Inst.PersistenceDataDays = 30
        Inst.CleanDB()

        Using Db As New puntsContext
            Assert.Equal({101, 102, 103}, Db.Transactions.Select(Function(t) t.TransactionId).OrderBy(Function(i) i))
            Assert.Equal({1, 2, 5}, Db.Events.Select(Function(e) e.Id).OrderBy(Function(i) i))
            Assert.Equal({1, 2}, Db.MeterValues.Select(Function(m) m.EventId).OrderBy(Function(i) i))
            Assert.Equal({5}, Db.ConnectorsState.Select(Function(s) s.EventId))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the NLog configuration stops its targets from writing into the folder before it
        ' is deleted; UpdStart is reset so it does not carry into other tests.
        NLog.LogManager.Configuration = Nothing
        Installation.UpdStart = Nothing
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
