''' <summary>
''' Tracks a pilot (allowed) power and a measured consumed power, and derives an UP/DOWN/STABLE
''' trend for each plus an ON_DEMAND/ON_EXCESS state. Setting PilotPower raises OnPilotChanged and
''' flags PublishPilotPower only on a real change, then updates the pilot trend. Setting
''' ConsumedPower updates the consumed trend, then reclassifies State. A pilot change alone leaves
''' State as it was until the next consumed sample arrives.
''' </summary>
Public Class EnergyBucket

    ''' <summary>
    ''' Consumed-power change below this counts as "no change" for the trend, and consumed within
    ''' this of pilot counts as matching in UpdateState.
    ''' </summary>
    Public Const CONSUME_HISTERESI As Single = 1
    ''' <summary>
    ''' A trend turns STABLE only after this many unchanged samples have been counted and one more
    ''' unchanged sample arrives.
    ''' </summary>
    Public Const CONSUME_STABLE_SAMPLES = 4
    Public Const PILOT_STABLE_SAMPLES = 2

    Public Event OnPilotChanged(Sender As Object)

    Dim _ConsumedPower As Single
    Dim _PilotPower As Single
    Dim _MaxPower As Integer
    ''' <summary>
    ''' Set back to True on every pilot change; nothing in this class clears it.
    ''' </summary>
    Dim _PublishPilotPower As Boolean = True

    Dim _State As ENERGY_STATES
    Dim _StateTimestamp As Date = Date.Now

    'Variables on which we calculate Trend
    Dim _LastPilotPower As Single
    Dim _LastConsumedPower As Single

    Dim _ConsumedTrend As TREND_STATES
    Dim _PilotTrend As TREND_STATES
    Enum ENERGY_STATES
        UNKNOWN = 0
        ON_DEMAND = 1
        ON_EXCESS = 2
    End Enum
    Public Enum TREND_STATES
        UNKNOWN = 0
        UP = 1
        DOWN = 2
        STABLE = 3
    End Enum

    Public Property MaxPower As Integer
        Get
            Return _MaxPower
        End Get
        Set(value As Integer)
            _MaxPower = value
        End Set
    End Property
    Public Property PublishPilotPower As Boolean
        Get
            Return _PublishPilotPower
        End Get
        Set(value As Boolean)
            _PublishPilotPower = value
        End Set
    End Property
    Public Property PilotPower As Single
        Get
            Return _PilotPower
        End Get
        Set(value As Single)
            ' The event fires after _PilotPower is assigned, so handlers reading PilotPower see
            ' the new value.
            If _PilotPower <> value Then
                PublishPilotPower = True
                _PilotPower = value
                RaiseEvent OnPilotChanged(Me)
            End If
            ' Runs even when the value is unchanged, so repeated equal writes advance the
            ' stable-sample counter.
            Me.UpdatePilotTrend()
        End Set
    End Property
    ''' <summary>
    ''' Same as PilotPower, but it copies the value into LastPilotPower instead of running the
    ''' trend. PilotTrend is left untouched, and the next trend comparison starts from this value.
    ''' </summary>
    Public WriteOnly Property PilotPowerNoTrend
        Set(value)
            If _PilotPower <> value Then
                PublishPilotPower = True
                _PilotPower = value
                RaiseEvent OnPilotChanged(Me)
            End If
            Me.LastPilotPower = _PilotPower
        End Set
    End Property

    Public Property ConsumedPower As Single
        Get
            Return _ConsumedPower
        End Get
        Set(value As Single)
            _ConsumedPower = value
            Me.UpdateConsumedTrend()
        End Set
    End Property
    Public Property State As ENERGY_STATES
        Get
            Return _State
        End Get
        Set(value As ENERGY_STATES)
            _State = value
        End Set
    End Property
    Public ReadOnly Property StateDescription As String
        Get
            Return State.ToString
        End Get
    End Property
    Public Property StateTimestamp As Date
        Get
            Return _StateTimestamp
        End Get
        Set(value As Date)
            _StateTimestamp = value
        End Set
    End Property


    Private Property LastPilotPower As Single
        Get
            Return _LastPilotPower
        End Get
        Set(value As Single)
            _LastPilotPower = value
        End Set
    End Property
    Private Property LastConsumedPower As Single
        Get
            Return _LastConsumedPower
        End Get
        Set(value As Single)
            _LastConsumedPower = value
        End Set
    End Property

    Private Property ConsumedTrend As TREND_STATES
        Get
            Return _ConsumedTrend
        End Get
        Set(value As TREND_STATES)
            _ConsumedTrend = value
        End Set
    End Property
    Private Property PilotTrend As TREND_STATES
        Get
            Return _PilotTrend
        End Get
        Set(value As TREND_STATES)
            _PilotTrend = value
        End Set
    End Property

    Function UpdatePilotTrend() As Boolean
        ' A Static local in an instance method keeps its value between calls. With
        ' PILOT_STABLE_SAMPLES = 2 after a change, unchanged calls make t 1, then 2, and the third
        ' unchanged call sets STABLE.
        Static t As Integer

        If PilotPower > LastPilotPower Then
            t = 0
            Me.PilotTrend = TREND_STATES.UP
        ElseIf PilotPower < LastPilotPower Then
            t = 0
            Me.PilotTrend = TREND_STATES.DOWN
        Else
            ' Until the counter fills, the previous UP or DOWN trend stays in place.
            If t < PILOT_STABLE_SAMPLES Then
                t += 1
            Else
                Me.PilotTrend = TREND_STATES.STABLE
            End If
        End If
        LastPilotPower = PilotPower

        Return True

    End Function

    Function UpdateConsumedTrend() As Boolean
        Static t As Integer

        'Update change date
        Me.StateTimestamp = Date.Now

        ' Example: last 10.0, new 10.6 gives a difference of 0.6 < 1, so it counts as a stable
        ' sample and LastConsumedPower becomes 10.6. Slow drift under 1 per sample therefore never
        ' reads as UP. Five such samples in a row give STABLE.
        If Math.Abs(ConsumedPower - LastConsumedPower) >= CONSUME_HISTERESI Then
            t = 0
            If ConsumedPower > LastConsumedPower Then
                Me.ConsumedTrend = TREND_STATES.UP
            ElseIf ConsumedPower < LastConsumedPower Then
                Me.ConsumedTrend = TREND_STATES.DOWN
            End If
        Else
            If t < CONSUME_STABLE_SAMPLES Then
                t += 1
            Else
                Me.ConsumedTrend = TREND_STATES.STABLE
            End If
        End If
        LastConsumedPower = ConsumedPower
        ' The only place State is recomputed, using the pilot trend as last set.
        Me.UpdateState()

        Return True

    End Function

    Function UpdateState() As Boolean
        'May be both are similar and the EV is not PAUSED or CHARGING. When both are EQUAL there is no ON_EXCESS nor ON_DEMAND
        If PilotPower = 0 Then
            Me.State = ENERGY_STATES.ON_DEMAND
        ElseIf Math.Abs(ConsumedPower - PilotPower) < CONSUME_HISTERESI Then
            Me.State = ENERGY_STATES.ON_DEMAND
        ElseIf Me.PilotTrend = TREND_STATES.UP AndAlso Me.ConsumedTrend = TREND_STATES.UP Then
            Me.State = ENERGY_STATES.ON_DEMAND
        ElseIf Me.PilotTrend = TREND_STATES.UP AndAlso Me.ConsumedTrend = TREND_STATES.DOWN Then
            Me.State = ENERGY_STATES.ON_EXCESS
        ElseIf Me.PilotTrend = TREND_STATES.DOWN AndAlso Me.ConsumedTrend = TREND_STATES.UP Then
            Me.State = ENERGY_STATES.ON_DEMAND
        ElseIf Me.PilotTrend = TREND_STATES.DOWN AndAlso Me.ConsumedTrend = TREND_STATES.DOWN Then
            Me.State = ENERGY_STATES.ON_DEMAND
        ElseIf Me.ConsumedTrend = TREND_STATES.STABLE Or Me.PilotTrend = TREND_STATES.STABLE Then
            Me.State = ENERGY_STATES.ON_EXCESS
        Else
            Me.State = ENERGY_STATES.UNKNOWN
        End If

        Return True

    End Function

    'Energy Requested by the EV (Power Available by Installation)
    Public RequestedPilotPower As Dictionary(Of IInstallation.PHASES, Single)
    ''' <summary>
    ''' Seeds all three phases with 0 so callers can index RequestedPilotPower by any phase without
    ''' a missing-key error.
    ''' </summary>
    Public Sub New()
        RequestedPilotPower = New Dictionary(Of IInstallation.PHASES, Single)
        RequestedPilotPower.Add(IInstallation.PHASES.PHASE1, 0)
        RequestedPilotPower.Add(IInstallation.PHASES.PHASE2, 0)
        RequestedPilotPower.Add(IInstallation.PHASES.PHASE3, 0)
    End Sub

End Class
