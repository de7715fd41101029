''' <summary>
''' Balances a three-phase installation by driving its registered single-phase balancers and
''' reconciling their results onto its own charge points. A run starts on connector add or remove,
''' on a request raised by a registered single-phase balancer, or on a forced synchronisation; the
''' constructor also hooks OnElapsedSecond to the clock. Each run refreshes totals from the most
''' loaded single-phase balancer and lets the phases balance. It then gives each charging connector
''' the smallest of its requested pilots, tokenizes and sends charging profiles. IsBalancing keeps
''' runs from overlapping, and a removed connector waits in a field until a run sends it a zero
''' profile.
''' </summary>
Public Class BalancerTriphasic : Inherits Balancer
    Public Property Monophasics As List(Of BalancerMonophasic)
    Private Property CurrentRemovedConnector As Connector
    Private Property LastCPBalanceablePower As Single
    Private Property MonoBalancer As BalancerMonophasic
    Private Property CallerBalancer As BalancerMonophasic
    ''' <summary>
    ''' Setting the flag pushes the same value to every registered single-phase balancer, so all
    ''' phases switch together. A balancer added later keeps its own value.
    ''' </summary>
    Public Overrides Property CanBalance As Boolean
        Get
            Return _CanBalance
        End Get
        Set(value As Boolean)
            _CanBalance = value
            If Monophasics IsNot Nothing Then
                For Each Item As BalancerMonophasic In Monophasics
                    Item.CanBalance = _CanBalance
                Next
            End If
        End Set
    End Property
    Private _CanBalance As Boolean

    ''' <summary>
    ''' The clock subscription stays in place until StopBalance removes the same handler.
    ''' </summary>
    Public Sub New(InstallationId As Integer, Line As IInstallation.PHASES)
        Monophasics = New List(Of BalancerMonophasic)
        Setup = New BalancerSetup
        Setup.InstallationId = InstallationId
        Setup.ConnectedToPhase = Line
        AddHandler Clock.OnSecondElapsed, AddressOf OnElapsedSecond
    End Sub
    Public Sub StopBalance()
        RemoveHandler Clock.OnSecondElapsed, AddressOf OnElapsedSecond
    End Sub
    ''' <summary>
    ''' Lets this phase trigger a three-phase run through OnRequestTriphasicBalance. Adding the same
    ''' balancer twice lists it twice and subscribes the handler twice.
    ''' </summary>
    Public Sub AddBalancerMonophasic(Balancer As BalancerMonophasic)
        Monophasics.Add(Balancer)
        AddHandler Balancer.OnRequestTriphasicBalance, AddressOf OnRequestTriphasicBalance
    End Sub
    ''' <summary>
    ''' The connector starts at its minimum set point, and CHARGE_POINT_ADDED makes DoBalance
    ''' postpone sending profiles. DoBalance is an Async Sub, so True returns as soon as it first
    ''' yields, before balancing ends.
    ''' </summary>
    Public Overrides Function AddConnector(Conn As Connector) As Boolean
        Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint
        Conn.IsCharging = True
        DoBalance(Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED)
        Return True
    End Function
    ''' <summary>
    ''' The connector is parked in CurrentRemovedConnector so that a run sends it a zero-limit
    ''' profile. If a run is already going, the current run or a later one sends it.
    ''' </summary>
    Public Overrides Function RemoveConnector(Conn As Connector) As Boolean
        Conn.EnergyBucket.PilotPower = 0
        Conn.IsCharging = False
        CurrentRemovedConnector = Conn
        DoBalance(Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED)
        Return True
    End Function
    Public Overrides Function UpdateProfiles() As Boolean
        ' While CanBalance is off, nothing is sent and True is still returned.
        If CanBalance Then
        ' Channels 0 to 4 are visited in order, so profiles go out channel by channel.
        For I As Integer = 0 To 4
            Dim BalancedPointsInChannel As List(Of ChargePoint) = BalancedPoints.Where(Function(b) (b.Setup.Channel = I)).ToList()
            ' A nonzero Count converts to True, so empty channels are skipped.
            If BalancedPointsInChannel.Count Then
                For Each BalancedPoint As ChargePoint In BalancedPointsInChannel
                    For Each Conn As Connector In BalancedPoint.Connectors
                        If Conn.IsCharging Then
                            Dim profile As New CPChargingProfile()
                            profile.ChargingSchedule = New CPChargingSchedule()
                            profile.ChargingProfileId = Conn.Setup.ConnectorId
                            profile.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
                            profile.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
                            profile.TransactionId = Conn.TransactionId
                            profile.StackLevel = 0
                            profile.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
                            profile.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
                            profile.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
                            ' The limit is the pilot in amps rounded to one decimal: for example,
                            ' 13.26 becomes 13.3.
                            profile.ChargingSchedule.ChargingSchedulePeriod(0).Limit = Math.Round(Conn.EnergyBucket.PilotPower, 1)
                            profile.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
                            ' Only pilots marked for publishing are sent, and clearing the flag
                            ' stops an unchanged pilot from being resent each run. The log line
                            ' below still runs for every charging connector.
                            If Conn.EnergyBucket.PublishPilotPower Then
                                BalancedPoint.CmdSetChargingProfile(Conn.Setup.ConnectorId, profile)
                                Conn.OnPilotChanged(Me)
                                Conn.EnergyBucket.PublishPilotPower = False
                            End If
                            Common.Log.Info($"***Updating Charging Profile on {Conn.Setup.BoxId} / {Conn.Setup.ConnectorId} with value {Conn.EnergyBucket.PilotPower}")
                        End If
                    Next
                Next
            End If
        Next
        ' Unbalanceable points get a fresh share of UnbalanceablesAvailablePower, as the last
        ' UpdatePower computed it. Their profiles are sent on every call, with no publish flag.
        If UnbalanceablesMgr.UnbalanceablePoints.Count > 0 Then
            UnbalanceablesMgr.DoBalance(UnbalanceablesAvailablePower)
            For Each CP As ChargePoint In UnbalanceablesMgr.UnbalanceablePoints
                For Each Conn As Connector In CP.Connectors
                    If Not Conn.IsOCPPChargepointDisconnected Then
                        Dim profile As New CPChargingProfile()
                        profile.ChargingSchedule = New CPChargingSchedule()
                        profile.ChargingProfileId = Conn.Setup.ConnectorId
                        profile.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
                        profile.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
                        profile.TransactionId = Conn.TransactionId
                        profile.StackLevel = 0
                        profile.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
                        profile.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
                        profile.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
                        ' The limit is the box-level pilot, so every connector of one charge point
                        ' gets the same value.
                        profile.ChargingSchedule.ChargingSchedulePeriod(0).Limit = UnbalanceablesMgr.PilotControl(CP.Setup.BoxId).PilotPower
                        profile.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
                        CP.CmdSetChargingProfile(Conn.Setup.ConnectorId, profile)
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
    ''' Finds the removed connector's charge point by BoxId through the installation's manager and
    ''' sends it a zero limit. The field is then cleared, so the profile goes out once.
    ''' </summary>
    Public Sub UpdateProfileRemovedConnector()
        If CurrentRemovedConnector IsNot Nothing Then
            Dim profile As New CPChargingProfile()
            profile.ChargingSchedule = New CPChargingSchedule()
            profile.ChargingProfileId = CurrentRemovedConnector.Setup.ConnectorId
            profile.ChargingProfilePurpose = CPChargingProfile.CHARGE_PROFILE_PURPOSE.TxProfile
            profile.ChargingProfileKind = CPChargingProfile.CHARGE_PROFILE_KIND.Relative
            profile.TransactionId = CurrentRemovedConnector.TransactionId
            profile.ChargingSchedule.ChargingSchedulePeriod = New List(Of CPChargingSchedulePeriod)
            profile.ChargingSchedule.ChargingRateUnit = CPChargingSchedule.CHARGING_RATE_UNIT.A
            profile.ChargingSchedule.ChargingSchedulePeriod.Add(New CPChargingSchedulePeriod)
            CurrentRemovedConnector.EnergyBucket.PilotPower = 0
            profile.ChargingSchedule.ChargingSchedulePeriod(0).Limit = 0
            profile.ChargingSchedule.ChargingSchedulePeriod(0).StartPeriod = 0
            MyInstall.CPManager.ChargePoints(CurrentRemovedConnector.Setup.BoxId).CmdSetChargingProfile(CurrentRemovedConnector.Setup.ConnectorId, profile)
            CurrentRemovedConnector.OnPilotChanged(Me)
            Common.Log.Info($"***Updating Charging Profile on {CurrentRemovedConnector.Setup.BoxId} / {CurrentRemovedConnector.Setup.ConnectorId} with value 0")
            CurrentRemovedConnector = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The sender is remembered so that the TRIPHASIC run skips it. With no balanced or
    ''' unbalanceable points nothing runs, but the caller is still recorded.
    ''' </summary>
    Public Sub OnRequestTriphasicBalance(Sender As Object, [Event] As Balancer.POWER_CHANGE_EVENTS)
        CallerBalancer = Sender
        If BalancedPoints.Count > 0 Or UnbalanceablesMgr.UnbalanceablePoints.Count > 0 Then
            DoBalance(Balancer.POWER_CHANGE_EVENTS.TRIPHASIC)
        End If
    End Sub
    ''' <summary>
    ''' CanBalance is assigned before the SINCHRONIZE run, so that run already sees the new state on
    ''' every phase.
    ''' </summary>
    Public Overrides Sub ForceCanBalance(State As Boolean)
        Common.Log.Info($"Balancer from {MyInstall.Setup.Name} Is enabled (Reset Cycle Finished)")
        ResetCycle = 0
        CanBalance = State
        DoBalance(Balancer.POWER_CHANGE_EVENTS.SINCHRONIZE)
    End Sub
    Public Overrides Sub ForceBuildingPower(Value As Single)
        BuildingPower = Value
    End Sub
    Public Overrides Sub ForceToggleTokenGroup()
    End Sub
    Public Overrides Sub ForcePolling()
    End Sub
    ''' <summary>
    ''' Rebuilds the totals from this balancer's own points and copies the power limits from the
    ''' single-phase balancer with the largest GrantedPower plus BuildingPower. At least one
    ''' single-phase balancer must be registered: on an empty list, FirstOrDefault gives Nothing and
    ''' the copy below throws.
    ''' </summary>
    Public Overrides Async Function UpdatePower() As Task(Of Boolean)
        MonoBalancer = Monophasics.OrderByDescending(Function(x) (x.GrantedPower + x.BuildingPower)).FirstOrDefault()
        Dim DisconnectedConnectors As Single
        Dim txConsumedPower As Single = 0
        Dim txPilotPower As Single = 0
        Dim MinCurrentSetpoint As Single = 0
        Dim TxConnectors As Integer = 0
        Dim TxConnectorsSchuko As Integer = 0
        Dim TotalConnectors As Integer = 0
        For Each cp As ChargePoint In BalancedPoints
            ' A charge point off the bus still reserves each connector's minimum set point as
            ' UnmanagedPower and counts toward the totals. It adds nothing to the charging
            ' figures.
            If cp.BusConnectionState = ChargePoint.BUS_CONNECTION_STATE.DISCONNECTED Then
                For Each conn As Connector In cp.Connectors
                    DisconnectedConnectors += conn.Setup.MinCurrentSetPoint
                    TotalConnectors += 1
                Next
                Continue For
            End If
            For Each conn As Connector In cp.Connectors
                If conn.IsCharging Then
                    txPilotPower += conn.EnergyBucket.PilotPower
                    txConsumedPower += conn.EnergyBucket.ConsumedPower
                    MinCurrentSetpoint += conn.Setup.MinCurrentSetPoint
                    TxConnectors += 1
                    If conn.Setup.IsSchuko Then
                        TxConnectorsSchuko += 1
                    End If
                End If
                TotalConnectors += 1
            Next
        Next
        ChargingConnectors = TxConnectors
        ChargingConnectorsSchuko = TxConnectorsSchuko
        ' The local TotalConnectors shadows the property, hence Me here. Connectors of
        ' unbalanceable points are then added on top.
        Me.TotalConnectors = TotalConnectors

        For Each cp As ChargePoint In UnbalanceablesMgr.UnbalanceablePoints
            Me.TotalConnectors += cp.Connectors.Count
        Next

        UnmanagedPower = DisconnectedConnectors
        RealSuppliedPower = txConsumedPower
        MinimalCPSPower = MinCurrentSetpoint

        BalanceablePower = MonoBalancer.BalanceablePower
        AvailablePower = MonoBalancer.AvailablePower
        MaxBalanceablePower = MonoBalancer.MaxBalanceablePower
        BuildingPower = MonoBalancer.BuildingPower
        SolarPower = MonoBalancer.SolarPower
        ' This is taken before the clamp below, so it can be negative. For example,
        ' BalanceablePower 20 with two disconnected connectors at 6 each leaves 20 - 12 = 8.
        UnbalanceablesAvailablePower = BalanceablePower - DisconnectedConnectors
        If BalanceablePower < 0 Then BalanceablePower = 0

        UnbalanceablesMgr.DoBalance(UnbalanceablesAvailablePower)

        GrantedPower = txPilotPower + UnbalanceablesMgr.Power()
        ' Splits balanceable power by point count: 3 points here and 1 in the chosen phase give 32
        ' * 3 / 4 = 24. The / operator divides in floating point, so the ratio is not truncated.
        TokenizerPower = BalanceablePower * (BalancedPoints.Count / (BalancedPoints.Count + MonoBalancer.BalancedPoints.Count))

        TokenizerMinimalCPSPower = MinCurrentSetpoint
        If Common.RTNotifier IsNot Nothing Then
            Await Common.RTNotifier.PublishBalancer(Me)
        End If
        Return True
    End Function
    ''' <summary>
    ''' A call that arrives while IsBalancing is set is dropped, not queued. As an Async Sub it
    ''' cannot be awaited, so errors are caught inside.
    ''' </summary>
    Public Overrides Async Sub DoBalance([Event] As Balancer.POWER_CHANGE_EVENTS)
        If Not IsBalancing Then
            IsBalancing = True
            Try
                ' Totals are refreshed first, so the phases balance from current figures.
                Await UpdatePower()
                Select Case [Event]
                    Case Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT, Balancer.POWER_CHANGE_EVENTS.POLLING, Balancer.POWER_CHANGE_EVENTS.SINCHRONIZE, Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED, Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED
                        For Each Bal As BalancerMonophasic In Monophasics
                            Bal.DoBalance([Event])
                        Next
                    ' A run requested by one phase rebalances only the other phases, with POLLING,
                    ' so the caller is not driven again.
                    Case Balancer.POWER_CHANGE_EVENTS.TRIPHASIC
                        For Each Bal As BalancerMonophasic In Monophasics
                            If Not Bal.Equals(CallerBalancer) Then
                                Bal.DoBalance(Balancer.POWER_CHANGE_EVENTS.POLLING)
                            End If
                        Next
                End Select
                Try
                    For Each point As ChargePoint In BalancedPoints
                        For Each conn As Connector In point.Connectors
                            If conn.IsCharging Then
                                ' For example, requests of 16 and 10 give 10. Any exception here,
                                ' such as Min on an empty collection, silently ends the loop and
                                ' leaves the remaining connectors at their previous pilot.
                                conn.EnergyBucket.PilotPower = (conn.EnergyBucket.RequestedPilotPower.Values).Min
                                conn.EnergyBucket.UpdateState()
                            End If
                        Next
                    Next
                Catch ex As Exception
                End Try
                ' The totals are recomputed after the pilots change, so GrantedPower and the
                ' tokenizer inputs reflect them; then each phase refreshes its own figures.
                Await UpdatePower()

                For Each Bal As BalancerMonophasic In Monophasics
                    Await Bal.UpdatePower()
                Next

                If MustTokenize() Then
                    If Not TokensEnabled OrElse TokenConditionsHasChanged() Then
                        StartTokenizer()
                    Else
                        ' A share may have given every connector its minimum again: those without a token go back to 0.
                        TokenizedConnectors.Where(Function(c) Not c.HasToken).ToList().ForEach(Sub(c) c.EnergyBucket.PilotPower = 0)
                    End If
                Else
                    StopTokenizer()
                End If

                ' After an add or remove, this run only sets the delay counter and sends no
                ' balanced profiles.
                If [Event] = Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_ADDED Or [Event] = Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED Then
                    MustUpdateProfilesSeconds = BALANCE_DELAY_ON_INOUT_CHARGER
                Else
                    UpdateProfiles()
                End If

                If [Event] = Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED OrElse CurrentRemovedConnector IsNot Nothing Then
                    UpdateProfileRemovedConnector()
                End If

                ' UpdateProfiles may have rebalanced the unbalanceable points, so the totals are
                ' refreshed again.
                If UnbalanceablesMgr.UnbalanceablePoints.Count > 0 Then
                    Await UpdatePower()
                End If

                PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE
                GenerateReport()

                IsBalancing = False
            Catch ex As Exception
                ' A failed step must not leave IsBalancing set, or every later balance is dropped.
                Common.Log.Error($"Balance on {Setup.ConnectedToPhase} failed. Cause: {ex.Message}")
                IsBalancing = False
            End Try
        End If
    End Sub

End Class
