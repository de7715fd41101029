Imports BriroRo
Imports DataStore.Models
Imports Xunit

''' <summary>
''' Load balancing through the real balancers, as Installation builds them from a database made with
''' DataStore's schema. Points with an RS485 address are balanced; OCPP-J points (Address 0) are the
''' unbalanceable boxes. The card manager is the serial server's, never started, so no port opens and
''' each profile sent stays queued in its point's ChargePointTasks. Seconds of the Clock are raised
''' without its timer.
''' </summary>
<Collection("installations")>
Public Class BalancingTests

    ''' <summary>
    ''' Sets shared tuning before any test runs. The reset, polling and token cycles of 1, 1 and 5
    ''' minutes are what the tests' Tick(60) and Tick(300) reach, and Init seeds the transaction ids
    ''' that StartCharging draws.
    ''' </summary>
    Shared Sub New()
        Common.Log = NLog.LogManager.GetLogger("tests")
        TicketManager.Init()
        CPTunning.AwaitCarReponse = 3600
        BalancerTunning.ResetCycleMinutes = 1
        BalancerTunning.PollingCycleMinutes = 1
        BalancerTunning.ResyncroCycleMinutes = 10
        BalancerTunning.TokenCycleMinutes = 5
        BalancerTunning.HisteresisSPL = 1
    End Sub

    ''' <summary>
    ''' Installation 1 of Power (= LimitPower) amps. Each point is "BoxId Address Channel MaxBoxCurrent
    ''' Connection..." with one connector (Min 6, Max 32) per connection; Meter adds a building meter.
    ''' </summary>
    Private Shared Function Site(Power As Integer, MinFixedPower As Integer, Meter As Boolean, ParamArray Points() As String) As Installation
        ' Each call points the context at a new temporary SQLite file named by a fresh GUID, so no
        ' test sees rows left by another; Migrate then builds DataStore's schema in it.
        puntsContext.SqliteConnectionString = $"Data Source={IO.Path.Combine(IO.Path.GetTempPath(), $"em-balancing-{Guid.NewGuid():N}.db")}"
        Call New DbMigrations().Migrate()
        Using Db As New puntsContext
            Db.Installations.Add(New Installations With {.InstallationId = 1, .Name = "Site", .Power = Power, .LimitPower = Power,
                .MinFixedPower = MinFixedPower, .Connection = "TRIPHASIC", .MaxPowerFactor = 100, .MinPowerFactor = 10})
            Db.SaveChanges()
            ' Each point string splits on spaces: BoxId, Address, Channel, MaxBoxCurrent, then one
            ' connection per connector. ConnectorId is c - 3, so "D 1 0 20 R R" gives connectors 1
            ' and 2, both on R.
            For i = 0 To Points.Length - 1
                Dim f = Points(i).Split(" "c)
                Db.Points.Add(New Points With {.Id = i + 1, .BoxId = f(0), .InstallationId = 1, .Address = CInt(f(1)), .Channel = CInt(f(2)),
                    .Protocol = "DORRERIX", .PollingInterval = 2500, .MaxBoxCurrent = CInt(f(3)), .Enabled = True})
                Db.SaveChanges()
                For c = 4 To f.Length - 1
                    Db.Connectors.Add(New Connectors With {.BoxId = f(0), .ConnectorId = c - 3, .Connection = f(c), .MinCurrentSetpoint = 6, .MaxCurrentSetpoint = 32})
                Next
            Next
            ' Id 100 is the meter the EV test later finds and retypes.
            If Meter Then Db.EnergyAnalyzers.Add(New EnergyAnalyzers With {.Id = 100, .InstallationId = 1, .Name = "Building", .Type = "ELECTRIC_BUILDING",
                .Address = 10, .Protocol = "MODBUS", .PollingInterval = 1000, .Connection = "_3P4N"})
            Db.SaveChanges()
        End Using
        ' Clears the Clock's shared event delegate, dropping handlers that installations of
        ' earlier tests attached, so Tick reaches only the installation built here.
        SecondElapsed.SetValue(Nothing, Nothing)
        ' A single new card manager replaces any earlier one; it is never started, so sent
        ' profiles stay queued in ChargePointTasks for Sent to read.
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(New CardsManager())
        ' The earlier installations are forgotten before installation 1 is loaded from the new
        ' database and started.
        TestDatabase.ForgetInstallations()
        InstallationsManager.Load(1)
        InstallationsManager.Start()
        Return InstallationsManager.Installations(1)
    End Function

    ''' <summary>What ChargePoint does when a connector starts charging: StartTransaction on the bus,
    ''' a Charging StatusNotification over OCPP-J.</summary>
    Private Shared Sub StartCharging(Inst As Installation, BoxId As String, Optional ConnectorId As Byte = 1)
        Dim Cp = Inst.CPManager.ChargePoints(BoxId)
        ' OCPP-J points report charging by a status notification. Bus points get a
        ' StartTransaction response whose id comes from TicketManager.
        If Cp.IsConnectedByOCPP Then
            Dim Status As New CPStatusNotification
            Status.Request.ConnectorId = ConnectorId
            Status.Request.Status = CPStatusNotification.StatusNotificationRequest.CURRENT_STATUS.Charging
            Cp.UpdateStateByInternalRequest(Status)
        Else
            Dim Tx As New CPStartTransaction
            Tx.Request.ConnectorId = ConnectorId
            Tx.Request.Timestamp = Date.Now
            Tx.Response.TransactionId = TicketManager.GetIdTransaction()
            Cp.UpdateStateByInternalResponse(Tx)
        End If
    End Sub

    Private Shared Sub StopCharging(Inst As Installation, BoxId As String)
        Dim Tx As New CPStopTransaction
        ' Only connector 0's transaction is stopped, so this ends charging on a point's first
        ' connector.
        Tx.Request.TransactionId = Inst.CPManager.ChargePoints(BoxId).Connectors(0).TransactionId
        Tx.Request.Timestamp = Date.Now
        Inst.CPManager.ChargePoints(BoxId).UpdateStateByInternalRequest(Tx)
    End Sub

    ''' <summary>Pilots of the connectors of balanced points, in load order.</summary>
    Private Shared Function Pilots(Inst As Installation) As String
        ' OCPP-J points are left out. Every connector of the other points is listed in dictionary
        ' order, so an idle connector shows as 0.
        Return String.Join(" ", From Cp In Inst.CPManager.ChargePoints.Values Where Not Cp.IsConnectedByOCPP
                                From Conn In Cp.Connectors Select Conn.EnergyBucket.PilotPower)
    End Function

    ''' <summary>Profiles queued since the last call, as "BoxId/Connector=Limit", and forgets them.</summary>
    Private Shared Function Sent(Inst As Installation) As String
        Dim Out As New List(Of String)
        For Each Cp In Inst.CPManager.ChargePoints.Values
            For Each Profile In Cp.ChargePointTasks.OfType(Of CPSetChargingProfile)()
                ' Only the limit of the first schedule period of each CPSetChargingProfile is
                ' read.
                Out.Add($"{Cp.Setup.BoxId}/{Profile.Request.ConnectorId}={Profile.Request.CsChargingProfiles.ChargingSchedule.ChargingSchedulePeriod(0).Limit}")
            Next
            ' Clears every queued task, not only the profiles, so the next call reports just what
            ' was queued after this one.
            Cp.ChargePointTasks.Clear()
        Next
        Return String.Join(" ", Out)
    End Function

    ''' <summary>
    ''' VB keeps an event's delegate in a hidden field named after the event plus "Event"; reading
    ''' it lets Tick raise OnSecondElapsed without the Clock's timer.
    ''' </summary>
    Private Shared ReadOnly SecondElapsed As Reflection.FieldInfo = GetType(Clock).GetField("OnSecondElapsedEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

    Private Shared Sub Tick(Seconds As Integer)
        For i = 1 To Seconds
            ' With no handler attached the field is Nothing and the null-conditional call does
            ' nothing.
            CType(SecondElapsed.GetValue(Nothing), Clock.OnSecondElapsedEventHandler)?.Invoke()
        Next
    End Sub

    ''' <summary>The building meter's answer card, with phase R at Amps.</summary>
    Private Shared Sub MeterReads(Inst As Installation, Amps As Integer)
        Dim Payload(101) As Byte
        ' Phase R current goes into bytes 26 and 27, high byte first, in thousandths of an amp.
        ' For example, 10 A gives 10000, which is bytes 27h and 10h.
        Payload(26) = CByte((Amps * 1000) >> 8) : Payload(27) = CByte((Amps * 1000) And 255)
        Inst.SPL.BuildingMeter.ProcessCard(New CardAnswer With {.Payload = Payload.ToList()})
    End Sub

    Private Shared Function Phase(Inst As Installation, Line As IInstallation.PHASES) As BalancerMonophasic
        Return CType(Inst.Balancers(Line), BalancerMonophasic)
    End Function

    <Fact>
    Public Sub Share_IsEqualWithTheRemainder_AndIsSentOnlyAfterTheResetCycle()
        ' 40 A over three R points: 40 / 3 is 13 with 1 left over, and the first point takes the
        ' extra amp, giving 14 13 13.
        Dim Inst = Site(40, 0, False, "A 1 0 32 R", "B 2 1 32 R", "C 3 4 32 R")
        StartCharging(Inst, "A") : StartCharging(Inst, "B") : StartCharging(Inst, "C")
        Assert.Equal("14 13 13", Pilots(Inst))
        Tick(59)
        ' Nothing is sent until the one-minute reset cycle ends at the 60th second.
        Assert.Equal("", Sent(Inst))
        Tick(1)
        Assert.Equal("A/1=14 B/1=13 C/1=13", Sent(Inst))

        ' With C stopped, 40 A splits as 20 and 20. C's 0 is sent at once, but the raises wait for
        ' the next ticks.
        StopCharging(Inst, "C")
        Assert.Equal("20 20 0", Pilots(Inst))
        Assert.Equal("C/1=0", Sent(Inst))
        Tick(5)
        Assert.Equal("A/1=20 B/1=20", Sent(Inst))
    End Sub

    <Fact>
    Public Sub TwoConnectorBox_IsCutToMaxBoxCurrent_ButNotBelowBothMinimums()
        Dim Inst = Site(63, 0, False, "D 1 0 20 R R", "E 2 0 10 R R")
        ' Runs on another thread with a 10-second limit, so a start that blocks fails the test
        ' instead of hanging it.
        Assert.True(Task.Run(Sub()
                                 StartCharging(Inst, "D", 1) : StartCharging(Inst, "D", 2)
                                 StartCharging(Inst, "E", 1) : StartCharging(Inst, "E", 2)
                             End Sub).Wait(10000))
        ' D's 20 A box current gives 10 per connector. For E, 10 / 2 = 5 is below the minimum of
        ' 6, so both connectors keep 6.
        Assert.Equal("10 10 6 6", Pilots(Inst))
    End Sub

    <Fact>
    Public Sub TriphasicConnector_TakesTheLowestShareOfItsPhases()
        Dim Inst = Site(32, 0, False, "A 1 0 32 R", "T 2 0 32 TRIPHASIC")
        StartCharging(Inst, "A") : StartCharging(Inst, "T")
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        ' R's 32 A is shared 16 and 16. T asks 32 on phase 2 but takes the lowest of its phase
        ' shares, which is 16.
        Assert.Equal("16 16", Pilots(Inst))
        Assert.Equal(32, Inst.CPManager.ChargePoints("T").Connectors(0).EnergyBucket.RequestedPilotPower(IInstallation.PHASES.PHASE2))
        Assert.Equal("A/1=16 T/1=16", Sent(Inst))
    End Sub

    <Fact>
    Public Sub BuildingRise_ShedsThePilots_ThenStopsAllAndTokenizes()
        Dim Inst = Site(40, 0, True, "A 1 0 32 R", "B 2 0 32 R", "C 3 0 32 R")
        StartCharging(Inst, "A") : StartCharging(Inst, "B") : StartCharging(Inst, "C")
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        Sent(Inst)
        ' A 10 A building load leaves 30 A, which gives 10 to each connector.
        MeterReads(Inst, 10)
        Assert.Equal("10 10 10", Pilots(Inst))
        Assert.Equal("A/1=10 B/1=10 C/1=10", Sent(Inst))
        ' At 26 A only 14 A remains. That holds two minimums of 6, so C drops to 0.
        MeterReads(Inst, 26)
        Assert.Equal("6 6 0", Pilots(Inst))
        Assert.Equal("A/1=6 B/1=6 C/1=0", Sent(Inst))
    End Sub

    <Fact>
    Public Sub BuildingFall_WaitsForPolling_WhichRaisesOnDemandConnectorsWithWhatOnExcessOnesLeave()
        Dim Inst = Site(40, 0, False, "A 1 0 32 R", "B 2 0 32 R", "C 3 0 32 R")
        Dim R = Phase(Inst, IInstallation.PHASES.PHASE1)
        ' Forcing 10 A of building load leaves 30 A, 10 for each connector.
        R.ForceBuildingPower(10)
        StartCharging(Inst, "A") : StartCharging(Inst, "B") : StartCharging(Inst, "C")
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        Sent(Inst)
        Dim Conns = Inst.CPManager.ChargePoints.Values.Select(Function(p) p.Connectors(0)).ToList()
        ' A is reported at 8.5 A six times, while B and C draw their full 10 A.
        For i = 1 To 6 : Conns(0).EnergyBucket.ConsumedPower = 8.5 : Next
        Conns(1).EnergyBucket.ConsumedPower = 10 : Conns(2).EnergyBucket.ConsumedPower = 10

        R.ForceBuildingPower(0)
        ' The fall to 0 A changes nothing until polling. At the 60th tick A is lowered to 8, and B
        ' and C split the remaining 32 A into 16 each.
        Assert.Equal("10 10 10", Pilots(Inst))
        Tick(60)
        Assert.Equal("8 16 16", Pilots(Inst))
        Assert.Equal("A/1=8 B/1=16 C/1=16", Sent(Inst))
    End Sub

    <Fact>
    Public Sub Tokenizer_GivesItsGroupTheMinimum_KeepsItThroughARebalance_AndRotates()
        Dim Inst = Site(13, 0, False, "A 1 0 32 R", "B 2 0 32 R", "C 3 0 32 R")
        StartCharging(Inst, "A") : StartCharging(Inst, "B") : StartCharging(Inst, "C")
        ' 13 A holds only two minimums of 6, so the third connector waits at 0.
        Assert.Equal("6 6 0", Pilots(Inst))
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        Assert.Equal("6 6 0", Pilots(Inst))
        Assert.Equal("A/1=6 B/1=6 C/1=0", Sent(Inst))
        ' After the 5-minute token cycle the minimum moves from A to C, giving 0 6 6. Toggling the
        ' token group then gives A 6, B 0, C 6.
        Tick(300)
        Assert.Equal("0 6 6", Pilots(Inst))
        Assert.Equal("A/1=0 B/1=6 C/1=6", Sent(Inst))
        Phase(Inst, IInstallation.PHASES.PHASE1).ForceToggleTokenGroup()
        Assert.Equal("A/1=6 B/1=0 C/1=6", Sent(Inst))
    End Sub

    <Fact>
    Public Sub UnbalanceableBoxes_GetAllTheirCurrentOrNothing_LeastChargedFirst_AndBalancedPointsTheRest()
        ' Address 0 makes the O points OCPP-J boxes, balanced by the unbalanceables manager rather
        ' than by Pilots.
        Dim Inst = Site(40, 0, False, "O1 0 0 16 R", "O2 0 0 16 R", "O3 0 0 16 R", "A 1 0 32 R")
        Dim R = Phase(Inst, IInstallation.PHASES.PHASE1)
        Dim Boxes = Function() String.Join(" ", R.UnbalanceablesMgr.PilotControl.Values.Select(Function(p) p.PilotPower))
        StartCharging(Inst, "O1") : StartCharging(Inst, "O2") : StartCharging(Inst, "O3") : StartCharging(Inst, "A")
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        ' Each box gets its full 16 A or nothing: two boxes take 32 A, the third gets 0, and A
        ' gets the remaining 8 A, so all 40 A are granted.
        Assert.Equal("16 16 0", Boxes())
        Assert.Equal("8", Pilots(Inst))
        Assert.Equal(40, R.GrantedPower)
        Tick(5)
        ' Five seconds later the boxes rotate: O2 gives way to O3, while the 40 A total stays
        ' granted.
        Assert.Equal("16 0 16", Boxes())
        Assert.Equal(40, R.GrantedPower)
    End Sub

    <Fact>
    Public Sub BuildingMeterTimeout_LeavesTheChargersOnlyMinFixedPower()
        Dim Inst = Site(40, 10, True, "A 1 0 32 R", "B 2 0 32 R")
        StartCharging(Inst, "A") : StartCharging(Inst, "B")
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        Sent(Inst)
        ' After a timeout the building load is taken as 30 A, which is Power minus MinFixedPower.
        ' That leaves 10 A, enough for one minimum of 6.
        Inst.SPL.BuildingMeter.ProcessCard(New CardAnswer With {.IsTimeout = True})
        Assert.Equal(30, Phase(Inst, IInstallation.PHASES.PHASE1).BuildingPower)
        Assert.Equal("6 0", Pilots(Inst))
        Assert.Equal("A/1=6 B/1=0", Sent(Inst))
    End Sub

    <Fact>
    Public Sub FractionalBudget_IsNeverOverGranted_ByTheShareOrTheTokenizer()
        Dim Inst = Site(40, 0, False, "A 1 0 32 R", "B 2 0 32 R")
        Phase(Inst, IInstallation.PHASES.PHASE1).ForceBuildingPower(28.4)
        ' 11.6 A: one connector gets 11 A, and two have room for a single minimum of 6 A.
        StartCharging(Inst, "A")
        Assert.Equal("11 0", Pilots(Inst))
        StartCharging(Inst, "B")
        Assert.Equal("6 0", Pilots(Inst))
    End Sub

    <Fact>
    Public Sub ABalanceThatFails_LeavesTheNextOnesRunning()
        Dim Inst = Site(32, 0, False, "A 1 0 32 R", "T 2 0 32 TRIPHASIC")
        Dim Reports = {"PHASE1", "TRIPHASIC"}.Select(Function(p) IO.Path.Combine(AppContext.BaseDirectory, $"Report{p}.csv")).ToList()
        ' The report flag is shared, so the Finally block turns it off and deletes the files even
        ' when charging throws.
        BalancerTunning.GenerateReport = True
        Try
            ' The balance reports are held open elsewhere, so writing them fails.
            Using R As New IO.FileStream(Reports(0), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None),
                  T As New IO.FileStream(Reports(1), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                StartCharging(Inst, "A") : StartCharging(Inst, "T")
            End Using
        Finally
            BalancerTunning.GenerateReport = False
            Reports.ForEach(Sub(f) IO.File.Delete(f))
        End Try
        ' Both pilots still reach 16 after the failed reports, so the later balance ran.
        Inst.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
        Assert.Equal("16 16", Pilots(Inst))
    End Sub

    <Fact>
    Public Sub EVBuildingMeter_GivesThePhasesWithoutAPartialMeterItsOwnCurrent()
        Site(40, 0, True, "A 1 0 32 R")
        Using Db As New puntsContext
            Db.EnergyAnalyzers.Find(100).Type = "ELECTRIC_BUILDING_EV"
            Db.EnergyAnalyzers.Add(New EnergyAnalyzers With {.Id = 101, .InstallationId = 1, .Name = "Chargers R", .Type = "ELECTRIC_PARTIAL_EV",
                .Address = 11, .Protocol = "MODBUS", .PollingInterval = 1000, .Connection = "R"})
            Db.SaveChanges()
        End Using
        Dim Spl As New EAMultimeter
        Spl.LoadMeters(1)
        Dim Payload(101) As Byte
        ' Bytes 30–31 carry 12000 and bytes 34–35 carry 9000, the phase 2 and phase 3 currents in
        ' thousandths of an amp.
        Payload(30) = CByte(12000 >> 8) : Payload(31) = CByte(12000 And 255) : Payload(34) = CByte(9000 >> 8) : Payload(35) = CByte(9000 And 255)
        Spl.BuildingMeter.ProcessCard(New CardAnswer With {.Payload = Payload.ToList()})
        Spl.PartialMeterR.ProcessCard(New CardAnswer With {.Payload = New Byte(101) {}.ToList()})
        ' Only R has a partial meter, so phases 2 and 3 take the building meter's 12 A and 9 A.
        Assert.Equal({12.0F, 9.0F}, {Spl.Phase2.Current, Spl.Phase3.Current})
    End Sub

    <Fact>
    Public Sub Load_WithoutAnId_LoadsEveryInstallation()
        Site(40, 0, False, "A 1 0 32 R")
        ' Forgetting first makes Load() read the database again. It holds only installation 1, so
        ' the loaded keys are exactly {1}.
        TestDatabase.ForgetInstallations()
        Assert.True(InstallationsManager.Load())
        Assert.Equal({1}, InstallationsManager.Installations.Keys)
    End Sub

End Class
