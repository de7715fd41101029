' Splits charging current on one phase of an installation among that phase's charge points, and
' writes this phase's requested current into the connectors of the paired triphasic balancer. A
' per-phase meter supplies building and solar current. Meter changes, connector add and remove,
' polling, sync and remote limits all lead into DoBalance. DoBalance uses IsBalancing to block
' re-entry, refreshes totals through UpdatePower, then picks a strategy by event: an even split,
' shedding from the highest pilots, or moving unused current to on-demand connectors. It then
' tokenizes, pushes charging profiles and publishes. Triphasic must be assigned before any
' balance, because UpdatePower reads it without a Nothing check.
Imports NLog

Public Class BalancerMonophasic : Inherits Balancer
    ''' <summary>
    ''' Paired balancer whose totals are added into this one's and whose connectors receive a
    ''' requested pilot for this phase. Most paths dereference it directly; only the BUILDING branch
    ''' checks it for Nothing.
    ''' </summary>
    Public Triphasic As BalancerTriphasic
    ''' <summary>
    ''' Raised after a connector is added or removed and after a BUILDING shed, carrying the same
    ''' event kind, so the triphasic side can react to this phase's change.
    ''' </summary>
    Public Event OnRequestTriphasicBalance(Sender As Object, [Event] As POWER_CHANGE_EVENTS)
    ''' <summary>
    ''' Holds one removed connector until UpdateProfileRemovedConnector sends it a zero profile. A
    ''' second removal before that send overwrites it, so only the latest connector gets the zero
    ''' profile from here.
    ''' </summary>
    Private _CurrentRemovedConnector As Connector
    Private Property CurrentRemovedConnector() As Connector
        Get
            Return _CurrentRemovedConnector
        End Get
        Set(ByVal Value As Connector)
            _CurrentRemovedConnector = Value
        End Set
    End Property
    ''' <summary>
    ''' BalanceablePower as it stood at the end of the previous balance. The BUILDING branch
    ''' compares against it so that shedding is considered only when the spare current has dropped.
    ''' </summary>
    Private _LastCPBalanceablePower As Single
    Private Property LastCPBalanceablePower() As Single
        Get
            Return _LastCPBalanceablePower
        End Get
        Set(ByVal Value As Single)
            _LastCPBalanceablePower = Value
        End Set
    End Property
    ''' <summary>
    ''' Records the installation and phase in a new BalancerSetup, then subscribes to building and
    ''' solar readings, both timeouts and the one-second clock. Readings only start to drive
    ''' balances once these handlers are attached.
    ''' </summary>
    Sub New(ByVal InstallationId As Integer, ByVal Line As IInstallation.PHASES, ByVal SPL As EAMultimeter)
        Setup = New BalancerSetup
        Setup.InstallationId = InstallationId
        Setup.ConnectedToPhase = Line
        Me.SPL = SPL
        AddHandler SPL.OnMeasuresUpdated, AddressOf BuildingMeter_OnMeasuresUpdated
        AddHandler SPL.OnSolarMeasuresUpdated, AddressOf SolarMeter_OnMeasuresUpdated
        AddHandler SPL.OnTimeout, AddressOf Meter_OnTimeOut
        AddHandler SPL.OnSolarTimeout, AddressOf Meter_OnSolarTimeOut
        AddHandler Clock.OnSecondElapsed, AddressOf OnElapsedSecond
    End Sub
    ''' <summary>
    ''' Returns its argument unchanged, with no meter read or conversion.
    ''' </summary>
    Public Function GetBuildingPower(ByVal Power As Single) As Single
        Return Power
    End Function
    ''' <summary>
    ''' Starts the connector at its minimum pilot and marks it charging, so the balance that follows
    ''' counts it in Divisor and MinimalCPSPower. DoBalance is an Async Sub, so the event below can
    ''' be raised before that balance finishes. If a balance is already running, the
    ''' CHARGE_POINT_ADDED balance is dropped. Always returns True.
    ''' </summary>
    Public Overrides Function AddConnector(ByVal Conn As Connector) As Boolean
        Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint
        Conn.IsCharging = True
        DoBalance(POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED)
        RaiseEvent OnRequestTriphasicBalance(Me, POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED)
        Return True
    End Function
    ''' <summary>
    ''' Zeroes the pilot and stores the connector so the CHARGE_POINT_REMOVED balance sends it a
    ''' zero-limit profile. If that balance is dropped because another is running, the connector
    ''' stays stored, and any later DoBalance sends the profile through the check near the end of
    ''' DoBalance.
    ''' </summary>
    Public Overrides Function RemoveConnector(ByVal Conn As Connector) As Boolean
        Conn.EnergyBucket.PilotPower = 0
        Conn.IsCharging = False
        CurrentRemovedConnector = Conn
        DoBalance(POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED)
        RaiseEvent OnRequestTriphasicBalance(Me, POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED)
        Return True
    End Function
    ''' <summary>
    ''' Does nothing unless CanBalance is set. Each charging connector of a balanced point gets a
    ''' relative TxProfile with one period starting at 0, limited in amps to its pilot. The profile
    ''' is sent only while PublishPilotPower is set, so an unchanged pilot is not resent.
    ''' Unbalanceable points are then re-split and every connected connector gets its box pilot,
    ''' with no publish flag check. Always returns True.
    ''' </summary>
    Public Overrides Function UpdateProfiles() As Boolean
        If CanBalance Then
            ' Points on channels 0 to 4 get a profile.
            For idx As Integer = 0 To 4
                Dim Fases As List(Of ChargePoint)
                ' Points are grouped by Setup.Channel, and a point whose channel is outside the
                ' loop range never gets a profile here. Fases.Count is used as a Boolean, so an
                ' empty group is skipped.
                Fases = BalancedPoints.Where(Function(b) b.Setup.Channel = idx).ToList
                If Fases.Count Then
                    For Each CP As ChargePoint In Fases
                        'Update Balancing points
                        For Each Conn As Connector In CP.Connectors
                            If Conn.IsCharging Then
                                Dim Prof As New CPChargingProfile
                                Prof.ChargingSchedule = New CPChargingSchedule
                                ' The profile id is the connector id, so every profile sent to a
                                ' connector carries the same id.
                                Prof.ChargingProfileId = Conn.Setup.ConnectorId
                                Prof.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
                                Prof.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
                                Prof.TransactionId = Conn.TransactionId
                                Prof.StackLevel = 0
                                Prof.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
                                Prof.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
                                Prof.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
                                ' The pilot is rounded to one decimal, for example 13.46 becomes
                                ' 13.5.
                                Prof.ChargingSchedule.ChargingSchedulePeriod(0).Limit = Math.Round(Conn.EnergyBucket.PilotPower, 1)
                                Prof.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
                                If Conn.EnergyBucket.PublishPilotPower Then
                                    CP.CmdSetChargingProfile(Conn.Setup.ConnectorId, Prof)
                                    Conn.OnPilotChanged(Me)
                                    ' The flag is cleared only after the send and the pilot
                                    ' notification, so a send that throws leaves it set for the
                                    ' next pass.
                                    Conn.EnergyBucket.PublishPilotPower = False
                                End If
                                Common.Log.Info($"***Updating Charging Profile on {Conn.Setup.BoxId} / {Conn.Setup.ConnectorId} with value {Conn.EnergyBucket.PilotPower}")
                            End If
                        Next
                    Next
                End If
            Next
            'Update Unbalanceables
            If UnbalanceablesMgr.UnbalanceablePoints.Count Then
                ' Re-splits the unbalanceable current using UnbalanceablesAvailablePower from the
                ' latest UpdatePower before the limits are read below.
                UnbalanceablesMgr.DoBalance(UnbalanceablesAvailablePower)
                For Each CP As ChargePoint In UnbalanceablesMgr.UnbalanceablePoints
                    For Each Conn As Connector In CP.Connectors
                        If Not Conn.IsOCPPChargepointDisconnected Then
                            Dim Prof As New CPChargingProfile
                            Prof.ChargingSchedule = New CPChargingSchedule
                            Prof.ChargingProfileId = Conn.Setup.ConnectorId
                            Prof.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
                            Prof.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
                            Prof.TransactionId = Conn.TransactionId
                            Prof.StackLevel = 0
                            Prof.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
                            Prof.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
                            Prof.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
                            ' The limit comes from the box-level pilot keyed by BoxId, so every
                            ' connector of one unbalanceable box gets the same limit.
                            Prof.ChargingSchedule.ChargingSchedulePeriod(0).Limit = UnbalanceablesMgr.PilotControl(CP.Setup.BoxId).PilotPower
                            Prof.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
                            CP.CmdSetChargingProfile(Conn.Setup.ConnectorId, Prof)
                            Conn.OnPilotChanged(Me)
                            Common.Log.Info($"***Updating Charging Profile on {Conn.Setup.BoxId} / {Conn.Setup.ConnectorId} with value {Conn.EnergyBucket.PilotPower}")
                        End If
                    Next
                Next
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds a zero-limit relative TxProfile for the stored connector, looks up its box through
    ''' MyInstall.CPManager by BoxId and sends it there. The field is cleared only after the send
    ''' and log, so an exception leaves it set and a later DoBalance tries again. Does nothing when
    ''' no connector is stored.
    ''' </summary>
    Public Sub UpdateProfileRemovedConnector()
        If CurrentRemovedConnector IsNot Nothing Then
            Dim Prof As New CPChargingProfile
            Prof.ChargingSchedule = New CPChargingSchedule
            Prof.ChargingProfileId = CurrentRemovedConnector.Setup.ConnectorId
            Prof.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
            Prof.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
            Prof.TransactionId = CurrentRemovedConnector.TransactionId
            Prof.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
            Prof.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
            Prof.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
            CurrentRemovedConnector.EnergyBucket.PilotPower = 0
            Prof.ChargingSchedule.ChargingSchedulePeriod(0).Limit = 0
            Prof.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
            MyInstall.CPManager.ChargePoints(CurrentRemovedConnector.Setup.BoxId).CmdSetChargingProfile(CurrentRemovedConnector.Setup.ConnectorId, Prof)
            CurrentRemovedConnector.OnPilotChanged(Me)
            Common.Log.Info($"***Updating Charging Profile on {CurrentRemovedConnector.Setup.BoxId} / {CurrentRemovedConnector.Setup.ConnectorId} with value 0")
            CurrentRemovedConnector = Nothing
        End If
    End Sub
    Public Sub SetMinFixedPower()
        ' Fakes a building load that leaves MinFixedPower to balance. For example, AvailablePower
        ' 63 and MinFixedPower 20 give BuildingPower 43 and BalanceablePower 20. If MinFixedPower
        ' exceeds AvailablePower, BuildingPower equals AvailablePower and BalanceablePower becomes
        ' 0.
        Dim MinPower As Integer = AvailablePower - MyInstall.Setup.MinFixedPower
        If MinPower < 0 Then MinPower = AvailablePower
        BuildingPower = MinPower
        DoBalance(POWER_CHANGE_EVENTS.BUILDING)
    End Sub
    ''' <summary>
    ''' This lowers the two connectors of a box alternately by 1 A, connector 0 first, until
    ''' their sum fits MaxBoxCurrent or both are at their minimum. It needs exactly two connectors
    ''' and returns the number of 1 A steps taken.
    ''' </summary>
    Public Function AdjustMaxPowerDuo(ByVal CP As ChargePoint, ByVal IsTriphasic As Boolean) As Integer
        ' Counts 1 A steps from 0 across both connectors. With MaxBoxCurrent 32 and pilots 20 and
        ' 16 (minimum 6), the loop ends at 18 and 14 and returns 4.
        Dim cont As Integer
        ' The single-phase path reads PilotPower but writes through PilotPowerNoTrend, so the loop
        ' only ends if that setter also lowers PilotPower.
        If Not IsTriphasic Then 'Monofasica
            If CP.Connectors(0).IsCharging AndAlso CP.Connectors(1).IsCharging Then
                ' The loop ends when the pair fits or both connectors are at their minimum, so
                ' two minimums above MaxBoxCurrent stay at their minimums.
                While CP.Connectors(0).EnergyBucket.PilotPower + CP.Connectors(1).EnergyBucket.PilotPower > CP.Setup.MaxBoxCurrent AndAlso (CP.Connectors(0).EnergyBucket.PilotPower > CP.Connectors(0).Setup.MinCurrentSetPoint OrElse CP.Connectors(1).EnergyBucket.PilotPower > CP.Connectors(1).Setup.MinCurrentSetPoint)
                    If CP.Connectors(0).EnergyBucket.PilotPower > CP.Connectors(0).Setup.MinCurrentSetPoint Then
                        CP.Connectors(0).EnergyBucket.PilotPowerNoTrend = CP.Connectors(0).EnergyBucket.PilotPower - 1
                        cont += 1
                    End If
                    ' The sum is checked again after connector 0 steps down, so connector 1 is
                    ' lowered only while the pair still exceeds MaxBoxCurrent.
                    If CP.Connectors(0).EnergyBucket.PilotPower + CP.Connectors(1).EnergyBucket.PilotPower > CP.Setup.MaxBoxCurrent Then
                        If CP.Connectors(1).EnergyBucket.PilotPower > CP.Connectors(1).Setup.MinCurrentSetPoint Then
                            CP.Connectors(1).EnergyBucket.PilotPowerNoTrend = CP.Connectors(1).EnergyBucket.PilotPower - 1
                            cont += 1
                        End If
                    End If
                End While
            End If
        Else
            ' The triphasic path applies the same stepping to each connector's RequestedPilotPower
            ' for this balancer's phase, leaving PilotPower untouched. Both paths do nothing
            ' unless both connectors are charging.
            If CP.Connectors(0).IsCharging AndAlso CP.Connectors(1).IsCharging Then
                While CP.Connectors(0).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) + CP.Connectors(1).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Setup.MaxBoxCurrent AndAlso (CP.Connectors(0).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Connectors(0).Setup.MinCurrentSetPoint OrElse CP.Connectors(1).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Connectors(1).Setup.MinCurrentSetPoint)
                    If CP.Connectors(0).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Connectors(0).Setup.MinCurrentSetPoint Then
                        CP.Connectors(0).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) -= 1
                        cont += 1
                    End If
                    If CP.Connectors(0).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) + CP.Connectors(1).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Setup.MaxBoxCurrent Then
                        If CP.Connectors(1).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > CP.Connectors(1).Setup.MinCurrentSetPoint Then
                            CP.Connectors(1).EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) -= 1
                            cont += 1
                        End If
                    End If
                End While
            End If
        End If
        Return cont
    End Function
    ''' <summary>
    ''' Returns the highest pilot among charging connectors of this phase's balanced points, or 0 if
    ''' none is charging. Power is an Integer, so a fractional pilot is rounded when stored. The
    ''' function has no As clause, so the result comes back as Object.
    ''' </summary>
    Public Function GetMaxGrantedPilot()
        Dim Power As Integer = 0
        For Each CP As ChargePoint In BalancedPoints
            For Each Conn As Connector In CP.Connectors
                If Conn.IsCharging Then
                    If Conn.EnergyBucket.PilotPower > Power Then
                        Power = Conn.EnergyBucket.PilotPower
                    End If
                End If
            Next
        Next
        Return Power
    End Function
    ''' <summary>
    ''' Returns the lowest pilot among charging connectors, starting from 100, so it returns 100
    ''' when nothing is charging. Fractional pilots are rounded when stored, as in
    ''' GetMaxGrantedPilot.
    ''' </summary>
    Public Function GetMinGrantedPilot()
        Dim Power As Integer = 100
        For Each CP As ChargePoint In BalancedPoints
            For Each Conn As Connector In CP.Connectors
                If Conn.IsCharging Then
                    If Conn.EnergyBucket.PilotPower < Power Then
                        Power = Conn.EnergyBucket.PilotPower
                    End If
                End If
            Next
        Next
        Return Power
    End Function
    ''' <summary>
    ''' Reads the current of the phase this balancer is wired to. The value is taken only if it
    ''' moves by at least HisteresisSPL, or if the meter is recovering from a timeout. With a
    ''' hysteresis of 1 and BuildingPower 20, a reading of 20.6 is ignored and 21.2 is taken.
    ''' </summary>
    Private Sub BuildingMeter_OnMeasuresUpdated(Sender As Object)
        Dim LastPower As Single = BuildingPower
        Select Case Setup.ConnectedToPhase
            Case IInstallation.PHASES.PHASE1
                If Math.Abs(BuildingPower - SPL.Phase1.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversFromTimeout Then
                    BuildingPower = SPL.Phase1.Current
                End If
            Case IInstallation.PHASES.PHASE2
                If Math.Abs(BuildingPower - SPL.Phase2.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversFromTimeout Then
                    BuildingPower = SPL.Phase2.Current
                End If
            Case IInstallation.PHASES.PHASE3
                If Math.Abs(BuildingPower - SPL.Phase3.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversFromTimeout Then
                    BuildingPower = SPL.Phase3.Current
                End If
        End Select
        ' Rebalances only when a reading was actually taken, so readings inside the hysteresis
        ' band cause no balance.
        If BuildingPower <> LastPower Then
            DoBalance(POWER_CHANGE_EVENTS.BUILDING)
        End If
    End Sub
    ''' <summary>
    ''' Same hysteresis rule as the building handler, applied to the solar meter's current on this
    ''' phase. A change raises a BUILDING balance because SolarPower adds to AvailablePower in
    ''' UpdatePower.
    ''' </summary>
    Private Sub SolarMeter_OnMeasuresUpdated(Sender As Object)
        Dim LastPower As Single = SolarPower
        'Actualiza valor
        Select Case Setup.ConnectedToPhase
            Case IInstallation.PHASES.PHASE1
                If Math.Abs(SolarPower - SPL.SolarMeter.Phase1.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversSolarFromTimeout Then
                    SolarPower = SPL.SolarMeter.Phase1.Current
                End If
            Case IInstallation.PHASES.PHASE2
                If Math.Abs(SolarPower - SPL.SolarMeter.Phase2.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversSolarFromTimeout Then
                    SolarPower = SPL.SolarMeter.Phase2.Current
                End If
            Case IInstallation.PHASES.PHASE3
                If Math.Abs(SolarPower - SPL.SolarMeter.Phase3.Current) >= BalancerTunning.HisteresisSPL Or SPL.RecoversSolarFromTimeout Then
                    SolarPower = SPL.SolarMeter.Phase3.Current
                End If
        End Select
        'Si cambia
        If LastPower <> SolarPower Then
            DoBalance(POWER_CHANGE_EVENTS.BUILDING)
        End If
    End Sub
    ''' <summary>
    ''' Turns a remote limit into a fake building load of LimitPower minus Value, with a floor of 0.
    ''' For example, LimitPower 40 and Value 25 give BuildingPower 15, and a Value of 50 gives 0.
    ''' This uses a strict greater-than against the hysteresis, unlike the meter handlers.
    ''' </summary>
    Public Sub RemoteSetMaxNominalPower(ByVal Value As Single)
        Dim NewPower As Single
        Dim MaxNominalCurrent As Integer = MyInstall.Setup.LimitPower
        If Value >= MaxNominalCurrent Then
            NewPower = 0
        Else
            NewPower = MaxNominalCurrent - Value
        End If
        If Math.Abs(NewPower - BuildingPower) > BalancerTunning.HisteresisSPL Then
            BuildingPower = NewPower
            DoBalance(POWER_CHANGE_EVENTS.BUILDING)
        End If
    End Sub
    ''' <summary>
    ''' Clears ResetCycle, sets CanBalance to State, and runs a SINCHRONIZE balance, which always
    ''' re-splits. With State False the balance still runs, but UpdateProfiles sends nothing.
    ''' </summary>
    Public Overrides Sub ForceCanBalance(ByVal State As Boolean)
        Common.Log.Info($"Balancer from {MyInstall.Setup.Name} Is enabled (Reset Cycle Finished)")
        ResetCycle = 0
        CanBalance = State
        DoBalance(POWER_CHANGE_EVENTS.SINCHRONIZE)
    End Sub
    ''' <summary>
    ''' Sets the building load directly, skipping the hysteresis the meter handlers apply, and
    ''' always runs a BUILDING balance.
    ''' </summary>
    Public Overrides Sub ForceBuildingPower(ByVal Value As Single)
        BuildingPower = Value
        DoBalance(POWER_CHANGE_EVENTS.BUILDING)
    End Sub
    ''' <summary>
    ''' Does nothing unless tokens are enabled. Otherwise it restarts the token toggle countdown at
    ''' a full cycle before switching groups.
    ''' </summary>
    Public Overrides Sub ForceToggleTokenGroup()
        If TokensEnabled Then
            TokenToggleCycle = BalancerTunning.TokenCycleMinutes * MINUTE
            ToggleTokenGroup()
        End If
    End Sub
    ''' <summary>
    ''' Restarts the polling countdown and runs a POLLING balance, which hands spare current to
    ''' on-demand connectors.
    ''' </summary>
    Public Overrides Sub ForcePolling()
        PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE
        DoBalance(POWER_CHANGE_EVENTS.POLLING)
    End Sub
    ''' <summary>
    ''' Sums this phase's points, then adds the triphasic balancer's totals. From those it derives
    ''' the available, balanceable and unbalanceable current, re-splits the unbalanceable boxes, and
    ''' publishes. ChargingConnectors and ChargingConnectorsSchuko count this phase only, and
    ''' DoBalance adds the triphasic counts itself.
    ''' </summary>
    Public Overrides Async Function UpdatePower() As Task(Of Boolean)
        Dim GrantedPower As Single = 0
        Dim RealSuppliedPower As Single = 0
        Dim MinimalCPSPower As Single = 0
        Dim Conns As Integer = 0
        Dim ConnsSchuko As Integer = 0
        Dim TotConns As Integer = 0
        Dim UnmanagedPower As Single = 0
        For Each CP As ChargePoint In BalancedPoints
            ' A point whose bus is disconnected cannot be piloted, so each of its connectors
            ' counts as unmanaged at its minimum, whether or not it is charging.
            If CP.BusConnectionState = ChargePoint.BUS_CONNECTION_STATE.DISCONNECTED Then
                For Each Conn As Connector In CP.Connectors  'Suma Unmanaged
                    UnmanagedPower = UnmanagedPower + Conn.Setup.MinCurrentSetPoint
                    TotConns += 1
                Next
            Else
                For Each Conn As Connector In CP.Connectors
                    If Conn.IsCharging Then
                        GrantedPower += Conn.EnergyBucket.PilotPower
                        RealSuppliedPower += Conn.EnergyBucket.ConsumedPower
                        MinimalCPSPower += Conn.Setup.MinCurrentSetPoint
                        Conns += 1
                        If Conn.Setup.IsSchuko Then ConnsSchuko += 1
                    End If
                    TotConns += 1
                Next
            End If
        Next
        'Solo los conectores del balanceador
        Me.UnmanagedPower = UnmanagedPower + Triphasic.UnmanagedPower
        ' GrantedPower also includes the unbalanceable boxes' current, so the BUILDING and POLLING
        ' branches compare everything already handed out against BalanceablePower.
        Me.GrantedPower = GrantedPower + Triphasic.GrantedPower + UnbalanceablesMgr.Power
        Me.RealSuppliedPower = RealSuppliedPower + Triphasic.RealSuppliedPower
        Me.MinimalCPSPower = MinimalCPSPower + Triphasic.MinimalCPSPower
        Me.ChargingConnectors = Conns
        Me.ChargingConnectorsSchuko = ConnsSchuko
        Me.TotalConnectors = TotConns
        For Each CP As ChargePoint In UnbalanceablesMgr.UnbalanceablePoints
            Me.TotalConnectors = Me.TotalConnectors + CP.Connectors.Count
        Next
        ' For example, Power 50, SolarPower 5 and BuildingPower 20 give BalanceablePower 35, which
        ' the cap below cuts to 32 when LimitPower is 32.
        AvailablePower = MyInstall.Setup.Power + SolarPower
        MaxBalanceablePower = MyInstall.Setup.LimitPower
        BalanceablePower = AvailablePower - BuildingPower
        If BalanceablePower > MaxBalanceablePower Then BalanceablePower = MaxBalanceablePower
        'Poniendo el pilotaje como estan, todas las Dependientes realizan correctamente el ciclo de petición incial de aumento de corriente (Si pueden) durante el primer ciclo del balancer
        'Para que dé tiempo, en las pollings o con muchas cargas necesita entre 20 y 25 segundos
        UnbalanceablesAvailablePower = BalanceablePower - UnmanagedPower - Triphasic.UnmanagedPower - Triphasic.GrantedPower
        UnbalanceablesMgr.DoBalance(UnbalanceablesAvailablePower)
        ' Me.UnmanagedPower already includes the triphasic part, and the floor of 0 keeps a large
        ' unmanaged load from making the balanceable current negative.
        BalanceablePower = BalanceablePower - Me.UnmanagedPower
        If BalanceablePower < 0 Then BalanceablePower = 0
        InstallationSuppliedPower = BuildingPower + Me.RealSuppliedPower
        'Intento de poner TokenizerPower segun relacion cargadores (NO VA BIEN)
        TokenizerPower = BalanceablePower * (BalancedPoints.Count / (BalancedPoints.Count + Triphasic.BalancedPoints.Count))
        'Fin Intento de poner TokenizerPower segun relacion cargadores
        TokenizerMinimalCPSPower = MinimalCPSPower
        'Aquí ya todo calculado, decirselo al inglés de momento
        If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishBalancer(Me)
        Return True
    End Function
    ''' <summary>
    ''' Calls that arrive while IsBalancing is set are dropped, not queued. This includes calls made
    ''' from event handlers during the awaits below.
    ''' </summary>
    Public Overrides Async Sub DoBalance(ByVal [Event] As POWER_CHANGE_EVENTS)
        Dim ToBalance As Boolean = False
        If Not IsBalancing Then
            IsBalancing = True
            Try
                ' Totals are refreshed first so the decisions below use the latest readings.
                Await UpdatePower()
                Select Case [Event]
                    Case POWER_CHANGE_EVENTS.BUILDING
                        'Antes de balancear, recalculamos triphasic si ha cambiado la potencia sobrante
                        If LastCPBalanceablePower > BalanceablePower Or (LastCPBalanceablePower = 0 And BalanceablePower = 0) Then    'Solo si hay menos potencia disponible que antes y si esta potencia pasa a diponible a traves de SPL permitimos recalcular. Si baja por declive, nunca
                            If InstallationSuppliedPower > BalanceablePower Then ToBalance = True
                            If BalanceablePower < GrantedPower Then ToBalance = True
                        End If
                        If ToBalance = False Then
                            ' When no re-split is needed, only the triphasic totals are refreshed.
                            If Triphasic IsNot Nothing Then Await Triphasic.UpdatePower
                        End If
                    Case POWER_CHANGE_EVENTS.CHARGE_POINT, POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED, POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED
                        ToBalance = True
                    Case POWER_CHANGE_EVENTS.SINCHRONIZE
                        ToBalance = True
                    Case POWER_CHANGE_EVENTS.POLLING
                        ToBalance = True
                End Select
                ' A change in tokenization conditions forces a re-split for any event, including a
                ' BUILDING event that would otherwise be skipped.
                If MustTokenize() AndAlso TokenConditionsHasChanged() Then
                    ToBalance = True
                End If
                ' Returning here skips the reset at the end of the Try, so the flag must be
                ' cleared before leaving.
                If ToBalance = False Then
                    IsBalancing = False
                    Return
                End If
                'Egin
                Select Case [Event]
                    Case POWER_CHANGE_EVENTS.CHARGE_POINT, POWER_CHANGE_EVENTS.SINCHRONIZE, POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED, POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED
                        Dim Balancy As Integer = 0 'Potencia máxima (AMPERIOS) para cada fase con más de medio decimal.
                        Dim Remain As Integer = 0 'Resto en decimas que sobran en cada Fase a repartir
                        Dim Divisor As Integer 'Número de conexiones con carga en el PONENTE
                        ' Schuko connectors are held at their minimum, so only non-Schuko charging
                        ' connectors on both balancers share the spare current. With a Divisor of
                        ' 0, Balancy and Remain stay 0 and every connector gets its minimum.
                        Divisor = ChargingConnectors + Triphasic.ChargingConnectors - ChargingConnectorsSchuko - Triphasic.ChargingConnectorsSchuko
                        If Divisor > 0 Then
                            ' Spare current above everyone's minimum and the unbalanceable boxes' pilots is split in whole amps. For
                            ' example, BalanceablePower 40 and MinimalCPSPower 18 with three
                            ' non-Schuko connectors at a 6 A minimum gives a spare of 22, Balancy
                            ' 7 and Remain 1, so the pilots become 14, 13 and 13.
                            Balancy = Int((BalanceablePower - UnbalanceablesMgr.Power - Triphasic.UnbalanceablesMgr.Power - MinimalCPSPower) / Divisor)
                            ' A negative spare makes both values negative. For example, a spare of
                            ' -5 with Divisor 3 gives Balancy -2 and Remain -2, which pushes
                            ' shares below the minimum for the clamp further down to catch.
                            Remain = Int((BalanceablePower - UnbalanceablesMgr.Power - Triphasic.UnbalanceablesMgr.Power - MinimalCPSPower) Mod Divisor)
                        End If
                        ' Remain is handed out in iteration order, to single-phase connectors
                        ' before triphasic ones, so the first connectors visited get the extra
                        ' amps.
                        For Each CP As ChargePoint In BalancedPoints
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging Then
                                    If Not Conn.Setup.IsSchuko Then
                                        Dim Remainsumer As Integer
                                        If Remain > 0 Then
                                            Remainsumer = +1
                                            Remain -= 1
                                        Else
                                            Remainsumer = 0
                                        End If
                                        ' Any part of a share above MaxCurrentSetPoint is not
                                        ' passed on to other connectors in this pass.
                                        If Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer > Conn.Setup.MaxCurrentSetPoint Then
                                            Conn.EnergyBucket.PilotPower = Conn.Setup.MaxCurrentSetPoint
                                        ElseIf (Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer) < Conn.Setup.MinCurrentSetPoint Then
                                            Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint
                                        Else
                                            Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer
                                        End If
                                    Else
                                        Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint
                                    End If
                                End If
                            Next
                            ' Two-connector boxes are then cut to MaxBoxCurrent, and current freed
                            ' this way is not handed to anyone else here.
                            If CP.Connectors.Count = 2 Then AdjustMaxPowerDuo(CP, False)
                        Next
                        ' Triphasic connectors get the same shares, but only in their
                        ' RequestedPilotPower entry for this phase.
                        For Each CP As ChargePoint In Triphasic.BalancedPoints
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging Then
                                    If Not Conn.Setup.IsSchuko Then
                                        Dim Remainsumer As Integer
                                        If Remain > 0 Then
                                            Remainsumer = +1
                                            Remain -= 1
                                        Else
                                            Remainsumer = 0
                                        End If
                                        If Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer > Conn.Setup.MaxCurrentSetPoint Then
                                            Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.Setup.MaxCurrentSetPoint
                                        ElseIf (Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer) < Conn.Setup.MinCurrentSetPoint Then
                                            Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.Setup.MinCurrentSetPoint
                                        Else
                                            Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.Setup.MinCurrentSetPoint + Balancy + Remainsumer
                                        End If
                                    Else
                                        Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.Setup.MinCurrentSetPoint
                                    End If
                                End If
                            Next
                            If CP.Connectors.Count = 2 Then AdjustMaxPowerDuo(CP, True)
                        Next
                    Case POWER_CHANGE_EVENTS.BUILDING
                        'bUCLE EN QUE SE APROPIA TODO EL PILOTO REQ AL PILOTO ASIGNADO
                        Dim BalancingPower As Integer = GrantedPower - BalanceablePower
                        ' The triphasic requests for this phase start from each connector's
                        ' current pilot, so shedding works on real values.
                        For Each CP As ChargePoint In Triphasic.BalancedPoints
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging Then
                                    Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.EnergyBucket.PilotPower
                                End If
                            Next
                        Next
                        'duelo con pilotos igulaes 
                        For i As Integer? = GlobalMaxCurrentSetpoint To GlobalMinCurrentSetpoint Step -1
                            ' Levels run from the global maximum down. At each level, every
                            ' connector sitting exactly there loses 1 A while the deficit lasts,
                            ' single-phase first. A lowered connector is met again at the next
                            ' level, which spreads the cuts. For example, pilots 16, 16 and 10
                            ' with a deficit of 3 end at 14, 15 and 10. A fractional pilot never
                            ' equals a level and is never lowered.
                            For Each CP As ChargePoint In BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        If Conn.EnergyBucket.PilotPower = CType(i, Single) Then
                                            If BalancingPower > 0 AndAlso Conn.EnergyBucket.PilotPower > Conn.Setup.MinCurrentSetPoint Then
                                                Conn.EnergyBucket.PilotPower -= 1
                                                BalancingPower -= 1
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            For Each CP As ChargePoint In Triphasic.BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        If Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = CType(i, Single) Then
                                            If BalancingPower > 0 AndAlso Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > Conn.Setup.MinCurrentSetPoint Then
                                                Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) -= 1
                                                BalancingPower -= 1
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next
                        'Como algo vaya mal amasamos hasta que salga
                        If BalancingPower > 0 Then
                            ' If the deficit survives every level, all charging pilots on both
                            ' sides for this phase are set to 0.
                            For Each CP As ChargePoint In BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        Conn.EnergyBucket.PilotPower = 0
                                    End If
                                Next
                            Next
                            For Each CP As ChargePoint In Triphasic.BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = 0
                                    End If
                                Next
                            Next
                        End If
                        ' Tells the triphasic side a BUILDING shed has been applied to its
                        ' requests for this phase.
                        RaiseEvent OnRequestTriphasicBalance(Me, POWER_CHANGE_EVENTS.BUILDING)
                    Case POWER_CHANGE_EVENTS.POLLING
                        Dim RemainingPower As Integer = 0
                        Dim OnDemandConnsMono As Integer = 0
                        Dim OnDemandConns As Integer = 0
                        Dim OnDemandSolarConnsMono As New List(Of Connector)
                        Dim OnDemandSolarConns As New List(Of Connector)
                        ' Spare current starts as whatever balanceable current has not been
                        ' granted.
                        If BalanceablePower > GrantedPower Then RemainingPower = BalanceablePower - GrantedPower 'Primero estalla sobrante 
                        For Each CP As ChargePoint In BalancedPoints  'Primera vuelta mono reseteando el Piloto Req 
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging AndAlso Conn.EnergyBucket.State = EnergyBucket.ENERGY_STATES.ON_DEMAND Then
                                    OnDemandConnsMono += 1
                                    OnDemandSolarConnsMono.Add(Conn)
                                End If
                            Next
                        Next
                        For Each CP As ChargePoint In Triphasic.BalancedPoints  'Primera vuelta tri reseteando el Piloto Req 
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging AndAlso Conn.EnergyBucket.State = EnergyBucket.ENERGY_STATES.ON_DEMAND Then
                                    OnDemandConns += 1
                                    OnDemandSolarConns.Add(Conn)
                                End If
                            Next
                        Next
                        ' Triphasic requests for this phase are reset to their pilots so the
                        ' reclaim pass below starts from real values.
                        For Each CP As ChargePoint In Triphasic.BalancedPoints
                            For Each Conn As Connector In CP.Connectors
                                If Conn.IsCharging Then
                                    Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.EnergyBucket.PilotPower
                                End If
                            Next
                        Next
                        'duelo con pilotos igulaes 
                        For i As Integer? = GlobalMaxCurrentSetpoint To GlobalMinCurrentSetpoint Step -1
                            ' At each level from the top, ON_EXCESS connectors drawing less than
                            ' their pilot give up 1 A into RemainingPower, never going below their
                            ' minimum. Because a lowered connector meets the next level too, a 16
                            ' A pilot drawing 12 steps down to 12 and frees 4.
                            For Each CP As ChargePoint In BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        If Conn.EnergyBucket.PilotPower = CType(i, Single) AndAlso Conn.EnergyBucket.State = EnergyBucket.ENERGY_STATES.ON_EXCESS Then
                                            If Conn.EnergyBucket.ConsumedPower < Conn.EnergyBucket.PilotPower Then
                                                If Conn.EnergyBucket.PilotPower > Conn.Setup.MinCurrentSetPoint Then
                                                    RemainingPower += 1
                                                    Conn.EnergyBucket.PilotPower -= 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            For Each CP As ChargePoint In Triphasic.BalancedPoints
                                For Each Conn As Connector In CP.Connectors
                                    If Conn.IsCharging Then
                                        If Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = CType(i, Single) AndAlso Conn.EnergyBucket.State = EnergyBucket.ENERGY_STATES.ON_EXCESS Then
                                            If Conn.EnergyBucket.ConsumedPower < Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) Then
                                                If Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) > Conn.Setup.MinCurrentSetPoint Then
                                                    RemainingPower += 1
                                                    Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) -= 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next
                        'Reconfiguramos Triphasic, que no está tan dominada. En bloques de 5 amperios desperdiciamos 1 amperio, mucho.
                        For Each Conn As Connector In OnDemandSolarConns
                            Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.EnergyBucket.PilotPower 'Plancha para segunda Vuelta
                        Next
                        'Segunda Vuelta aumentando analizando cuello de Botella Monofasica ....
                        If OnDemandConnsMono + OnDemandConns > 0 And RemainingPower > 0 Then
                            ' Levels run upward. Each on-demand connector at the current level
                            ' gains 1 A while spare remains, so the lowest pilots rise first. For
                            ' example, pilots 8 and 12 with 5 spare end at 13 and 12.
                            For i As Integer? = GlobalMinCurrentSetpoint To GlobalMaxCurrentSetpoint Step 1
                                For Each Conn As Connector In OnDemandSolarConnsMono
                                    If Conn.EnergyBucket.PilotPower = CType(i, Single) Then
                                        If RemainingPower > 0 Then
                                            ' A connector whose box pair already reaches
                                            ' MaxBoxCurrent is skipped, keeping the box within its
                                            ' limit.
                                            If Conn.Sibling IsNot Nothing AndAlso Conn.EnergyBucket.PilotPower + Conn.Sibling.EnergyBucket.PilotPower >= Conn.Setup.MaxBoxCurrent Then
                                                'Siblings que ya alcanzan el máximo comentado
                                            Else
                                                ' A connector at its maximum is set to that maximum
                                                ' without using spare current.
                                                If Conn.EnergyBucket.PilotPower + 1 > Conn.Setup.MaxCurrentSetPoint Then
                                                    Conn.EnergyBucket.PilotPower = Conn.Setup.MaxCurrentSetPoint
                                                Else
                                                    Conn.EnergyBucket.PilotPower += 1
                                                    RemainingPower -= 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                For Each Conn As Connector In OnDemandSolarConns
                                    If Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = CType(i, Single) Then
                                        If RemainingPower > 0 Then
                                            If Conn.Sibling IsNot Nothing AndAlso Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) + Conn.Sibling.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) >= Conn.Setup.MaxBoxCurrent Then
                                                'Siblings que ya alcanzan el máximo comentado
                                            Else
                                                If Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) + 1 > Conn.Setup.MaxCurrentSetPoint Then
                                                    Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) = Conn.Setup.MaxCurrentSetPoint
                                                Else
                                                    Conn.EnergyBucket.RequestedPilotPower(Setup.ConnectedToPhase) += 1
                                                    RemainingPower -= 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                End Select
                For Each CP As ChargePoint In BalancedPoints  'Para cada Conector que CARGA lo pongo en ESTABLE
                    For Each Conn As Connector In CP.Connectors
                        If Conn.IsCharging Then
                            ' Only this phase's charging connectors have their state updated;
                            ' triphasic connectors are left alone.
                            Conn.EnergyBucket.UpdateState()
                        End If
                    Next
                Next
                'Reset Desbloqueo Polling bucle para Triphasic
                LastCPBalanceablePower = BalanceablePower
                ' Totals are refreshed after the pilots change so the tokenizer, report and
                ' publish see the new GrantedPower.
                Await UpdatePower()
                'Activar, Pausar o Reanudar el Tokenizer
                If MustTokenize() Then
                    ' The tokenizer is started when it is off or when its conditions have changed,
                    ' and stopped once tokenizing is no longer needed.
                    If TokensEnabled = False OrElse TokenConditionsHasChanged() Then
                        StartTokenizer()
                    Else
                        ' A share may have given every connector its minimum again: those without a token go back to 0.
                        TokenizedConnectors.Where(Function(c) Not c.HasToken).ToList().ForEach(Sub(c) c.EnergyBucket.PilotPower = 0)
                    End If
                Else
                    StopTokenizer()
                End If
                'Build optimal charging profiles (Only if the link is active, it will try, if the link qe must do anything)
                If Not [Event] = POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED And Not [Event] = POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED Then
                    UpdateProfiles()
                Else
                    MustUpdateProfilesSeconds = BALANCE_DELAY_ON_INOUT_CHARGER   ' Time for SPL stabilization and better builgings control
                End If
                'Update profile removed ccp (it could be retried)
                If [Event] = POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED OrElse CurrentRemovedConnector IsNot Nothing Then
                    UpdateProfileRemovedConnector()
                End If
                'Update Unbalanceables and upload again recalculated Unbalanceable current
                If UnbalanceablesMgr.UnbalanceablePoints.Count > 0 Then
                    Await UpdatePower()
                End If

                ' Any completed balance restarts the polling countdown, not just a POLLING one.
                PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE
                GenerateReport()
                If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishBalancer(Me)
                IsBalancing = False
            Catch ex As Exception
                ' A failed step must not leave IsBalancing set, or every later balance is dropped.
                Common.Log.Error($"Balance on {Setup.ConnectedToPhase} failed. Cause: {ex.Message}")
                IsBalancing = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' When the building meter times out, the balancer falls back to the fixed minimum.
    ''' SetMinFixedPower already runs a BUILDING balance, and the totals are refreshed once more
    ''' afterwards.
    ''' </summary>
    Private Async Sub Meter_OnTimeOut(Sender As Object)
        SetMinFixedPower()
        Await UpdatePower()
    End Sub
    ''' <summary>
    ''' A solar timeout drops solar current to 0 and refreshes totals without balancing, so pilots
    ''' keep their values until the next balance.
    ''' </summary>
    Private Async Sub Meter_OnSolarTimeOut(Sender As Object)
        SolarPower = 0
        Await UpdatePower()
    End Sub
End Class
