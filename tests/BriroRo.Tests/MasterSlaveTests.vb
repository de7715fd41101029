Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports BriroRo
Imports DataStore.Models
Imports MasterSlaveInterface
Imports Xunit

''' <summary>
''' A master sharing its grid connection among slaves, its Modbus TCP building meter, and a slave
''' left without its master. Each test has its own database; the meter is a loopback listener
''' answering function 04 with MeterWords.
''' </summary>
Public Class MasterSlaveTests
    Implements IDisposable

    Private ReadOnly Meter As New TcpListener(IPAddress.Loopback, 0)
    Private MeterWords As UShort() = {7, 0}
    Private ReadOnly Requests As New Concurrent.ConcurrentQueue(Of Byte())

    Public Sub New()
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("MasterSlaveTests")
        MasterSlaveInterface.Logger.SetLogger()
        SPLMaster.SPLModbusWord = 12
        Meter.Start()
        ServeMeter()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Meter.Stop()
    End Sub

    Private Async Sub ServeMeter()
        Try
            Using Client = Await Meter.AcceptTcpClientAsync(), Stream = Client.GetStream()
                Dim Request(11) As Byte
                While Await Stream.ReadAsync(Request, 0, 12) = 12
                    Requests.Enqueue(Request.ToArray())
                    Dim Reply As New List(Of Byte)(Request.Take(4))
                    Reply.AddRange({0, CByte(3 + 2 * MeterWords.Length), Request(6), 4, CByte(2 * MeterWords.Length)})
                    For Each Word In MeterWords
                        Reply.AddRange({CByte(Word >> 8), CByte(Word And &HFF)})
                    Next
                    Await Stream.WriteAsync(Reply.ToArray(), 0, Reply.Count)
                End While
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Database(Rows As String)
        TestDatabase.Create(IO.Directory.CreateTempSubdirectory("em-ms-").FullName, Rows)
    End Sub

    ''' <summary>Reads the meter once and returns the amps it gave.</summary>
    Private Function ReadMeter(SPL As SPLMaster, Words As UShort()) As Integer
        MeterWords = Words
        Dim Got As New TaskCompletionSource(Of Integer)
        Dim Handler As SPLMaster.OnPowerUpdatedEventHandler = Sub(s, v) Got.TrySetResult(v)
        AddHandler SPL.OnPowerUpdated, Handler
        Assert.True(SPL.ReadSPL())
        Assert.True(Got.Task.Wait(3000))
        RemoveHandler SPL.OnPowerUpdated, Handler
        Return Got.Task.Result
    End Function

    ''' <summary>
    ''' A 34 A master whose meter reads 7 kW on 3 x 400 V (10 A), so 24 A are left to share.
    ''' Slaves (Galroros rows) listen on port 1, where nothing answers, so posting parameters fails
    ''' at once.
    ''' </summary>
    Private Function StartMaster(Slaves As String) As MasterInstallation
        Database("INSERT INTO EnergyAnalyzers VALUES (1, 11, 'Meter', 'CUSTOM', 0, 0, '127.0.0.1', 'MODBUS', 1000, 'TRIPHASIC');
INSERT INTO Galroros VALUES " & Slaves)
        Dim Inst As New Installations With {.InstallationId = 11, .Name = "Master", .Power = 34, .LimitPower = 34, .Connection = "TRIPHASIC", .MaxPowerFactor = 100, .MinPowerFactor = 10}
        Dim Master As New MasterInstallation(Inst) With {.MasterToSlaveInterval = 1, .SlaveTimeoutInterval = 30}
        Master.SPL.SPL.Port = CType(Meter.LocalEndpoint, IPEndPoint).Port
        Assert.True(Master.SPL.ReadSPL())
        Assert.Equal(10, ReadMeter(Master.SPL, {7, 0}))
        Return Master
    End Function

    Private Shared Function Scan(Master As MasterInstallation) As Task
        Return CType(GetType(MasterInstallation).GetMethod("ScanGalroros", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Master, Nothing), Task)
    End Function

    <Fact>
    Public Sub SPLMaster_TurnsTheMetersKilowattsIntoAmps()
        Dim SPL As New SPLMaster(New EnergyAnalyzers With {.IpAddress = "127.0.0.1", .Connection = "TRIPHASIC", .PollingInterval = 1000})
        SPL.SPL.Port = CType(Meter.LocalEndpoint, IPEndPoint).Port
        Assert.True(SPL.ReadSPL())
        Assert.Equal(10, ReadMeter(SPL, {7, 0}))
        Assert.Equal(New Byte() {0, 1, 0, 0, 0, 6, 1, 4, 0, 12, 0, 2}, Requests.Last())
        SPL.Setup.Connection = IInstallation.CONNECTIONS.R
        Assert.Equal(30, ReadMeter(SPL, {7, 0}))
        ReadMeter(SPL, {0, 1})
        Assert.Equal(65536, SPL.Value)
        ' A negative reading (power sent back to the grid) is a signed 32-bit value.
        Assert.Equal(-30, ReadMeter(SPL, {&HFFF9US, &HFFFFUS}))
    End Sub

    <Fact>
    Public Async Function Master_SharesByMaxPowerAndHandsThePoolToSlavesOnCharge() As Task
        Dim Master = StartMaster("(11, '127.0.0.2', 1, 32, 6), (11, '127.0.0.3', 1, 16, 6)")
        Assert.True(Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.2", .TotalPoints = 2, .PointsOnCharge = 1, .ConsumedPower = 10, .Status = GalroroStatus.SLAVE_STATUS.RUNNING}))
        Assert.True(Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.3", .TotalPoints = 1, .Status = GalroroStatus.SLAVE_STATUS.RUNNING}))
        Assert.False(Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.9", .TotalPoints = 5}))
        Assert.Equal(10, Master.GalroroSlaves(0).State.ConsumedPower)
        Assert.Equal(GalroroStatus.SLAVE_STATUS.RUNNING, Master.GalroroSlaves(1).State.Status)

        Await Scan(Master)
        ' Shares 16 and 8. The first wants 10 + 7 for its idle point, so it keeps 16; the second
        ' wants 7 and leaves 1 A in the pool, which goes to the first.
        Assert.Equal(24, Master.BalanceablePower)
        Assert.Equal({17.0F, 7.0F}, Master.GalroroSlaves.Select(Function(s) s.Parameters.NominalPower))
    End Function

    <Fact>
    Public Async Function Master_ReservesTheMinimumOfASilentSlaveAndSharesTheRest() As Task
        Dim Master = StartMaster("(11, '127.0.0.2', 1, 32, 6), (11, '127.0.0.3', 1, 16, 6), (11, '127.0.0.4', 1, 32, 6)")
        Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.2", .TotalPoints = 2, .PointsOnCharge = 1, .ConsumedPower = 10})
        Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.3", .TotalPoints = 1})
        Master.UpdateGalroroState(New GalroroStatus With {.Ip = "127.0.0.4", .TotalPoints = 2, .PointsOnCharge = 2, .ConsumedPower = 20})
        Dim Silent = Master.GalroroSlaves(2)
        Silent.LastStateTimeStamp = Now.AddMinutes(-1)

        Await Scan(Master)
        ' 24 - 6 reserved = 18, shared 12 and 6 by MaxPower 32 and 16; the silent one gets its 6.
        Assert.True(Silent.InTimeout)
        Assert.Equal(18, Master.BalanceablePower)
        Assert.Equal({12.0F, 6.0F, 6.0F}, Master.GalroroSlaves.Select(Function(s) s.Parameters.NominalPower))
    End Function

    <Fact>
    Public Sub Slave_FallsBackToItsMinimumOnceWhenTheMasterIsSilent()
        Database("INSERT INTO Installations VALUES (12, 'Slave', 40, 40, 10, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, PollingInterval, MaxBoxCurrent) VALUES (1, 'MS-CP1', 12, 0, 0, 'DORRERIX', 2500, 32);
INSERT INTO Connectors VALUES ('MS-CP1', 1, 'MS-CP1', 'R', 6, 32, 0);")
        InstallationsManager.Load(12)
        Dim Slave = InstallationsManager.Installations(12)
        Slave.Start()
        Slave.IsSlave = True : Slave.MasterIp = "127.0.0.1" : Slave.MasterTimeoutInterval = 30 : Slave.SlaveToMasterInterval = 3600
        Slave.LastMasterAccessTimeStamp = Now.AddMinutes(-1)
        Dim Phase1 = Slave.Balancers(IInstallation.PHASES.PHASE1)
        Dim Tick = Sub() GetType(Installation).GetMethod("OnElapsedSecond", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Slave, Nothing)

        Tick()
        ' 40 A available, 10 A left to the chargers.
        Assert.True(Slave.MasterInTimeout)
        Assert.Equal(30, Phase1.BuildingPower)
        Phase1.ForceBuildingPower(0)
        Tick()
        Assert.Equal(0, Phase1.BuildingPower)

        Slave.MasterIsActive()
        Assert.False(Slave.MasterInTimeout)
    End Sub
End Class
