Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports BriroRo
Imports GenIOMobilLib
Imports Xunit

''' <summary>
''' A bus channel's CardsManager on a pseudo-terminal, with stubs/rs485_bus.py as the devices on
''' the bus: a charge point at address 1 and a meter at Modbus address 10. In the LinuxManager
''' collection because both put managers into CardsManager.Managers.
''' </summary>
<Collection("LinuxManager")>
Public Class BusChannelTests
    Implements IDisposable

    Private ReadOnly Dir As String = Directory.CreateTempSubdirectory("em-bus").FullName
    Private ReadOnly Manager As New CardsManager(Common.CHANNELS.RS485_0) With {.PortName = Path.Combine(Dir, "rs485-0")}
    Private ReadOnly Control As Integer
    Private ReadOnly Bus As Process

    Public Sub New()
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("tests")
        Dim Root = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "stubs", "rs485_bus.py"))
            Root = Path.GetDirectoryName(Root)
        Loop
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Control = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Bus = New Process With {.StartInfo = New ProcessStartInfo("python3") With {.RedirectStandardOutput = True, .RedirectStandardInput = True}}
        For Each Arg In {Path.Combine(Root, "stubs", "rs485_bus.py"), "-q", "--link", Manager.PortName, "--cp", "1", "--meter", "10",
                         "--control", Control.ToString(), "--exec", "meter 10 v=230 i=10,12,8"}
            Bus.StartInfo.ArgumentList.Add(Arg)
        Next
        Dim Ready As New Threading.ManualResetEventSlim
        AddHandler Bus.OutputDataReceived, Sub(s, e)
                                               If e.Data IsNot Nothing AndAlso e.Data.Contains("-- bus on") Then Ready.Set()
                                           End Sub
        Bus.Start()
        Bus.BeginOutputReadLine()
        Assert.True(Ready.Wait(10000), "rs485_bus.py did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.Close()
        Bus.Kill()
        Bus.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>The owner of a device, as CardsManager hands it its answers</summary>
    Private Class Owner
        Implements ICardSubscriptor
        Public Profile As CardProfile
        Public ReadOnly Answers As New BlockingCollection(Of CardAnswer)

        Public Sub New(Address As UShort, PollingTime As UShort)
            Profile = New CardProfile With {.Owner = CByte(Address), .DeviceType = CardProfile.DEVICE_TYPES.CHARGE_POINT, .Address = Address,
                .Protocol = IProtocol.PROTOCOLS.DORRERIX, .PollingTime = PollingTime, .Payload = New List(Of Byte) From {10}}
        End Sub
        Public ReadOnly Property Id As Byte Implements ICardSubscriptor.Id
            Get
                Return Profile.Owner
            End Get
        End Property
        Public Function GenerateProfileCard() As CardProfile Implements ICardSubscriptor.GenerateProfileCard
            Return Profile
        End Function
        Public Function ProcessCard(Card As Card) As Task(Of Boolean) Implements ICardSubscriptor.ProcessCard
            Answers.Add(Card)
            Return Task.FromResult(True)
        End Function
        Public Function SendCard(Card As Card) As Boolean Implements ICardSubscriptor.SendCard
            Return False
        End Function
        Public Function NextAnswer() As CardAnswer
            Dim Answer As CardAnswer = Nothing
            Assert.True(Answers.TryTake(Answer, 5000), "no answer")
            Return Answer
        End Function
    End Class

    <Fact>
    Public Sub ChargePoint_IsPolledInDorrerixFramesAndItsRepliesGoToItsOwner()
        Dim CP As New Owner(1, 300)
        Manager.Register(CP)
        Assert.True(Manager.Start())
        Dim Boot = CP.NextAnswer()
        Assert.False(Boot.IsTimeout)
        Assert.Equal(New Byte() {10, 1, IOCPPCommand.COMMANDS.BOOT_NOTIFICATION}, Boot.Payload.Take(3))
        Dim Idle = CP.NextAnswer()
        Assert.Equal(New Byte() {10, 0}, Idle.Payload)
        Assert.Equal(1, Idle.Owner)
    End Sub

    <Fact>
    Public Sub Meter_IsPolledInModbusRtuAndCGE300ReadsItsFigures()
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(Manager)
        Try
            Dim Meter As New CGE300(New DataStore.Models.EnergyAnalyzers With {.Id = 2, .Name = "M", .Type = "ELECTRIC_BUILDING", .Channel = 0,
                .Address = 10, .Protocol = "MODBUS", .PollingInterval = 300, .Connection = "_3P4N"})
            Dim Measured As New Threading.ManualResetEventSlim
            AddHandler Meter.OnMeasuresUpdated, Sub(m) Measured.Set()
            Assert.True(Manager.Start())
            Assert.True(Measured.Wait(5000))
            Assert.Equal({230.0F, 230.0F, 230.0F}, {Meter.Phase1.Voltage, Meter.Phase2.Voltage, Meter.Phase3.Voltage})
            Assert.Equal({10.0F, 12.0F, 8.0F}, {Meter.Phase1.Current, Meter.Phase2.Current, Meter.Phase3.Current})
            Assert.Equal({2300.0F, 2760.0F, 1840.0F}, {Meter.Phase1.Power, Meter.Phase2.Power, Meter.Phase3.Power})
        Finally
            CardsManager.Managers.Remove(Manager)
        End Try
    End Sub

    <Fact>
    Public Sub TelnetConsole_IsToldThereIsNoSerialServerLinkAndClosedWhileTheBusIsStillPolled()
        Dim CP As New Owner(1, 300)
        Manager.Register(CP)
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(Manager)
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Assert.True(Manager.Start())
            Using User As New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port)
                User.ReceiveTimeout = 5000
                Dim Session As New TelnetClient With {.Channel = Listener.AcceptSocket()}
                Session.Start()
                Assert.Contains("No serial server link", New StreamReader(User.GetStream()).ReadToEnd())
            End Using
            Dim Answers = CP.Answers.Count
            Assert.True(Threading.SpinWait.SpinUntil(Function() CP.Answers.Count > Answers, 5000), "the bus is no longer polled")
        Finally
            Listener.Stop()
            CardsManager.Managers.Remove(Manager)
        End Try
    End Sub

    <Fact>
    Public Sub DeviceThatDoesNotReply_GetsATimeoutAnswer()
        Dim Missing As New Owner(7, 300)
        Manager.Register(Missing)
        Assert.True(Manager.Start())
        Dim Answer = Missing.NextAnswer()
        Assert.True(Answer.IsTimeout)
        Assert.Equal(7, Answer.Owner)
        Assert.Empty(Answer.Payload)
    End Sub

    <Fact>
    Public Sub CommandCard_ReachesTheChargePointAndItsReplyCarriesTheTicket()
        Dim CP As New Owner(1, 0)
        Manager.Register(CP)
        Assert.True(Manager.Start())
        Dim SetProfile As New CPSetChargingProfile
        SetProfile.Request.ConnectorId = 1
        SetProfile.Request.CsChargingProfiles = New CPChargingProfile With {.ChargingProfileId = 1, .TransactionId = 5,
            .ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile, .ChargingSchedule = New CPChargingSchedule With {
            .ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A,
            .ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod) From {New CPChargingSchedulePeriod With {.Limit = 16}}}}
        ' Typed as Card, as ChargePoint sends its commands.
        Dim Command As Card = New CardCommand With {.Owner = 1, .TicketId = "T-1", .Payload = SetProfile.EncodeBin()}
        Assert.True(Manager.SendCard(Command))

        Dim Answer = CP.NextAnswer()
        Assert.Equal("T-1", Answer.TicketId)
        Assert.Equal(New Byte() {12, 1, IOCPPCommand.COMMANDS.SET_CHARGING_PROFILE, 1}, Answer.Payload)
        Using Client As New TcpClient("127.0.0.1", Control), Stream = Client.GetStream(), Reader As New StreamReader(Stream)
            Stream.Write(Text.Encoding.ASCII.GetBytes("list" & vbLf))
            Assert.Contains("conn1 Available tx=0 tag=- E=0Wh pilot=16A", Reader.ReadLine())
        End Using
    End Sub
End Class
