Imports System.Diagnostics
Imports System.IO
Imports BriroRo
Imports Xunit

''' <summary>
''' The serial server link to the STM board stand-in (stubs/stm_board.py on a pseudo-terminal),
''' joined as the program joins it: a CardsManager on the port, the installation loaded from the
''' database, the channel started and the board reset. The board withholds its first ACK.
''' </summary>
Public Class BoardLinkFixture
    Implements IDisposable

    ''' <summary>
    ''' As an IClassFixture, this is built once for all tests of SerialServerLinkTests, and they
    ''' share the board, the link and this folder.
    ''' </summary>
    Public ReadOnly Dir As String = Directory.CreateTempSubdirectory("em-link").FullName
    Public ReadOnly BoardLog As String = Path.Combine(Dir, "board.log")
    Public ReadOnly StubsLog As String = Path.Combine(Dir, "stubs.log")
    Public ReadOnly Stubs As String
    ''' <summary>
    ''' The port the board stub is controlled through; Next excludes the upper bound, so it lies in
    ''' 20000–29999.
    ''' </summary>
    Public ReadOnly Control As Integer = New Random().Next(20000, 30000)
    Private ReadOnly Board As Process

    Public Sub New()
        Stubs = AppContext.BaseDirectory
        ' Walks up from the build output to the first folder that holds stubs/bin.
        Do Until Directory.Exists(Path.Combine(Stubs, "stubs", "bin"))
            Stubs = Path.GetDirectoryName(Stubs)
        Loop
        Stubs = Path.Combine(Stubs, "stubs")
        ' stubs/bin is put first on the PATH (":" separated), so commands such as date resolve to
        ' the stubs, which record them in STUBS_LOG; clock tests count those lines.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Stubs, "bin") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("STUBS_LOG", StubsLog)
        LoggerManager.Start(Path.Combine(Dir, "${shortdate}.log"), "info", "", "")
        CPTunning.AwaitCarReponse = 5
        CPTunning.MeterValueSampleInterval = 60
        BalancerTunning.ResetCycleMinutes = 1
        BalancerTunning.PollingCycleMinutes = 1
        BalancerTunning.ResyncroCycleMinutes = 10
        ' Analyzers 2 (Building, three-phase) and 3 (Solar, single-phase) are the meters that the
        ' "meter 2" and "meter 3" commands answer for. Point CP001 is at address 1.
        TestDatabase.Create(Dir, "
INSERT INTO Installations VALUES (1, 'Link site', 63, 50, 0, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, PollingInterval, MaxBoxCurrent) VALUES (1, 'CP001', 1, 1, 0, 'DORRERIX', 500, 32);
INSERT INTO Connectors VALUES ('CP001', 1, 'CP001-1', 'R', 6, 32, 0);
INSERT INTO EnergyAnalyzers (Id, InstallationId, Name, Type, Channel, Address, Protocol, PollingInterval, Connection) VALUES
 (2, 1, 'Building', 'ELECTRIC_BUILDING', 0, 10, 'MODBUS', 500, '_3P4N'), (3, 1, 'Solar', 'SOLAR', 0, 11, 'MODBUS', 500, '_1P1N');")

        Dim Link = Path.Combine(Dir, "stm")
        ' --drop-acks 1 makes the board withhold its first ACK; the resend test reads that from
        ' the board log.
        Board = Process.Start(New ProcessStartInfo("python3", $"{Path.Combine(Stubs, "stm_board.py")} --link {Link} --control {Control} --log {BoardLog} --drop-acks 1") With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' The pseudo-terminal must exist before the CardsManager opens it.
        WaitFor(Function() File.Exists(Link), "the board's port")

        ' The flag starts false, so the identification test can see the board's identification set
        ' it.
        LinuxManager.DateTimeIsValid = False
        ' Only one manager is left, on the board's port, before the channel starts.
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(New CardsManager() With {.PortName = Link})
        TestDatabase.ForgetInstallations()
        InstallationsManager.Load(1)
        CardsManager.StartActiveManagers()
        Common.ShutDown()
        ' Every test starts only after the charge point has booted over the link.
        WaitFor(Function() Log().Contains("request BootNotification"), "the charge point's boot")
    End Sub

    Public Function Log() As String
        ' FileShare.ReadWrite lets the file be read while the board process still writes to it.
        Using r As New StreamReader(New FileStream(BoardLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    Public Sub Send(Command As String)
        ' A second run of the stub sends one command to the running board through the control
        ' port; exit code 0 means it was delivered.
        Dim p = Process.Start(New ProcessStartInfo("python3", $"{Path.Combine(Stubs, "stm_board.py")} --send {Control} ""{Command}""") With {.RedirectStandardOutput = True})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    ''' <summary>
    ''' Polls every 100 ms and throws a TimeoutException that names What once Seconds (default 60)
    ''' have passed.
    ''' </summary>
    Public Shared Sub WaitFor(Condition As Func(Of Boolean), What As String, Optional Seconds As Integer = 60)
        Dim Until = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Throw New TimeoutException("waiting for " & What)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The serial-server manager is closed before the board process is killed.
        CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).Close()
        CardsManager.Managers.Clear()
        Board.Kill()
    End Sub
End Class

Public Class SerialServerLinkTests
    Implements IClassFixture(Of BoardLinkFixture)

    Private ReadOnly Link As BoardLinkFixture
    Private ReadOnly Site As Installation

    Public Sub New(Fixture As BoardLinkFixture)
        Link = Fixture
        ' Site is the installation that the fixture loaded, and it is the same object for every
        ' test.
        Site = InstallationsManager.Installations(1)
    End Sub

    <Fact>
    Public Sub AnUnacknowledgedCardIsSentAgainAfterTwoSeconds()
        ' Lines for profiles to owner 1; the first of these had its ACK withheld.
        Dim Profiles = Link.Log().Split(vbLf).Where(Function(l) l.Contains("RX PROFILE owner=1 ")).ToList()
        Assert.True(Profiles.Count >= 2)
        Assert.Contains("(ACK withheld)", Profiles(0))
        ' An equal seq shows that the second line is a resend of the same card, not a new one.
        Assert.Equal(Profiles(0).Substring(Profiles(0).IndexOf("seq=")).Split(" ")(0), Profiles(1).Substring(Profiles(1).IndexOf("seq=")).Split(" ")(0))
        ' The first twelve characters of each board log line are its time of day.
        Dim Gap = TimeSpan.Parse(Profiles(1).Substring(0, 12)) - TimeSpan.Parse(Profiles(0).Substring(0, 12))
        Assert.InRange(Gap.TotalSeconds, 1.9, 3)
    End Sub

    <Fact>
    Public Sub TheIdentificationSetsTheSTMVersionAndTheClockOnce()
        Assert.Equal("1.00", Versions.STMVersion)
        Assert.True(LinuxManager.DateTimeIsValid)
        ' Counts the date -s calls that the stub recorded, which are the system clock settings.
        Dim ClockSettings = Function() File.ReadAllLines(Link.StubsLog).Count(Function(l) l.StartsWith("date -s "))
        Dim Before = ClockSettings()
        Assert.True(Before >= 1)
        Dim Identifications = Link.Log().Split(vbLf).Count(Function(l) l.Contains("TX IDENTIFICATION"))
        Link.Send("ident")
        ' After the second identification, a 500 ms pause gives any clock setting time to appear;
        ' an unchanged count shows the clock is set only once.
        BoardLinkFixture.WaitFor(Function() Link.Log().Split(vbLf).Count(Function(l) l.Contains("TX IDENTIFICATION")) > Identifications, "a second identification")
        Threading.Thread.Sleep(500)
        Assert.Equal(Before, ClockSettings())
    End Sub

    <Fact>
    Public Sub TheWebSetsTheBoardsClockAndTheSystemClock()
        ' Taking the count first means that earlier STM commands can't satisfy the wait.
        Dim Cards = Link.Log().Split(vbLf).Count(Function(l) l.Contains("RX STM_COMMAND"))
        Call New WebToSTM().SetDateAndTime(2030, 1, 2, 3, 4, 5)
        BoardLinkFixture.WaitFor(Function() Link.Log().Split(vbLf).Count(Function(l) l.Contains("RX STM_COMMAND")) > Cards, "the STM command")
        Assert.Contains("SET_DATE_TIME", Link.Log().Split(vbLf).Last(Function(l) l.Contains("RX STM_COMMAND")))
        Assert.Contains("date -s 2030-01-02 03:04:05", File.ReadAllText(Link.StubsLog))
    End Sub

    <Fact>
    Public Sub MeterAnswersReachTheirMetersForEachWiring()
        ' Meter 2 is the three-phase Building analyzer and meter 3 the single-phase Solar one;
        ' with p=auto, Solar phase 1 has power 229 × 5 = 1145.
        Link.Send("meter 2 v=230,231,232 i=10,11,12 p=auto wiring=3p")
        Link.Send("meter 3 v=229 i=5 p=auto wiring=1p")
        ' The wait is on a value from each meter, so both answers have arrived before the asserts.
        BoardLinkFixture.WaitFor(Function() Site.SPL.SolarMeter.Phase1.Current = 5 AndAlso Site.SPL.BuildingMeter.Phase3.Current = 12, "the meters' figures")
        Assert.Equal(231, Site.SPL.BuildingMeter.Phase2.Voltage)
        Assert.Equal(11, Site.SPL.BuildingMeter.Phase2.Current)
        Assert.Equal(229, Site.SPL.SolarMeter.Phase1.Voltage)
        Assert.Equal(1145, Site.SPL.SolarMeter.Phase1.Power)
    End Sub

    <Fact>
    Public Sub AChargeByCardIsAnsweredAndStored()
        Dim Connector = Site.CPManager.ChargePoints("CP001").Connectors(0)
        Link.Send("start 1 1 TAG1 1000")
        BoardLinkFixture.WaitFor(Function() Connector.TransactionId <> 0, "the transaction id")
        Link.Send("mv 1 1 power=7000 energy=1500 current=10")
        BoardLinkFixture.WaitFor(Function() Link.Log().Contains("answer MeterValues"), "the meter values answer")
        ' The id is saved before the stop, which sets TransactionId back to 0.
        Dim Id = Connector.TransactionId
        Link.Send("stop 1 1")
        BoardLinkFixture.WaitFor(Function() Connector.TransactionId = 0, "the stop")
        ' The stop changes the pilot: AwaitCarReponse s later the program asks for meter values, which
        ' the idle connector sends without a transaction. It stays out of its balancer.
        Dim Stopped = Link.Log().Length
        BoardLinkFixture.WaitFor(Function() Link.Log().Substring(Stopped).Contains("msg=MeterValues"), "the triggered meter values")
        BoardLinkFixture.WaitFor(Function() Link.Log().Substring(Stopped).Contains("answer MeterValues"), "their answer")
        ' After a forced balancing pass and two seconds, no connector is charging and no profile
        ' was sent.
        Site.Balancers(IInstallation.PHASES.PHASE1).ForceCanBalance(True)
        Threading.Thread.Sleep(2000)
        Assert.Equal(0, Site.Balancers(IInstallation.PHASES.PHASE1).ChargingConnectors)
        Assert.DoesNotContain("SetChargingProfile", Link.Log().Substring(Stopped))

        Dim Log = Link.Log()
        Assert.Contains("answer Authorize", Log)
        Assert.Contains($"answer StartTransaction tx={Id} Accepted", Log)
        Assert.Contains("answer StopTransaction", Log)
        ' The stored charge has tag TAG1 and an end time, and its meter values include the 7000 W
        ' sample.
        Dim Stored = New DataStore.Models.DbStore().GetTransactionInfo(Id, "CP001")
        Assert.Equal("TAG1", Stored.Tag)
        Assert.NotNull(Stored.To)
        Assert.Contains(New DataStore.Models.DbStatistics().GetTransactionMeterValues(Id), Function(m) m.Power = 7000)
    End Sub
End Class
