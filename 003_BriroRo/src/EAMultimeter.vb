' Merges readings from several CGE300 energy analyzers of one installation into three per-phase
' measures and re-raises them as this class's own events. LoadMeters fills the meter slots from
' the data store and wires each meter's update and timeout events to the private handlers. The
' building and partial meters share one update handler. It marks the sender as fresh in a flag,
' and once the building meter and the partials its type needs have all reported, it writes Phase1
' to Phase3 and raises OnMeasuresUpdated. The solar meter has its own handlers and timeout state.
' Every handler ends by publishing the sending meter through Common.RTNotifier when one is set.
Imports EAMeasures = BriroRo.IEnergyAnalyzer.EAMeasures

Public Class EAMultimeter
    ''' <summary>
    ''' Slot for the meter of type ELECTRIC_BUILDING or ELECTRIC_BUILDING_EV; its type decides how
    ''' the update handler forms the phase currents.
    ''' </summary>
    Private _BuildingMeter As CGE300
    Property BuildingMeter() As CGE300
        Get
            Return _BuildingMeter
        End Get
        Set(value As CGE300)
            _BuildingMeter = value
        End Set
    End Property
    Private _SolarMeter As CGE300
    Property SolarMeter() As CGE300
        Get
            Return _SolarMeter
        End Get
        Set(value As CGE300)
            _SolarMeter = value
        End Set
    End Property
    ''' <summary>
    ''' Single-phase partial meters, one per connection R, S and T; R feeds only Phase1, S only
    ''' Phase2 and T only Phase3.
    ''' </summary>
    Private _PartialMeterR As CGE300
    Property PartialMeterR() As CGE300
        Get
            Return _PartialMeterR
        End Get
        Set(value As CGE300)
            _PartialMeterR = value
        End Set
    End Property
    Private _PartialMeterS As CGE300
    Property PartialMeterS() As CGE300
        Get
            Return _PartialMeterS
        End Get
        Set(value As CGE300)
            _PartialMeterS = value
        End Set
    End Property
    Private _PartialMeterT As CGE300
    Property PartialMeterT() As CGE300
        Get
            Return _PartialMeterT
        End Get
        Set(value As CGE300)
            _PartialMeterT = value
        End Set
    End Property
    ''' <summary>
    ''' Partial meter on a triphasic connection; under an ELECTRIC_BUILDING_EV building meter it
    ''' takes precedence over the single-phase partials whenever it is fresh.
    ''' </summary>
    Private _PartialTriphasicMeter As CGE300
    Property PartialTriphasicMeter() As CGE300
        Get
            Return _PartialTriphasicMeter
        End Get
        Set(value As CGE300)
            _PartialTriphasicMeter = value
        End Set
    End Property
    ''' <summary>
    ''' Aggregate phase measures, created up front because the EV branches assign only their Current
    ''' and would otherwise hit Nothing; the ELECTRIC_BUILDING branch replaces them with the
    ''' building meter's Phase1 to Phase3.
    ''' </summary>
    Private _Phase1 As New EAMeasures
    Property Phase1() As EAMeasures
        Get
            Return _Phase1
        End Get
        Set(value As EAMeasures)
            _Phase1 = value
        End Set
    End Property
    Private _Phase2 As New EAMeasures
    Property Phase2() As EAMeasures
        Get
            Return _Phase2
        End Get
        Set(value As EAMeasures)
            _Phase2 = value
        End Set
    End Property
    Private _Phase3 As New EAMeasures
    Property Phase3() As EAMeasures
        Get
            Return _Phase3
        End Get
        Set(value As EAMeasures)
            _Phase3 = value
        End Set
    End Property
    ''' <summary>
    ''' Set by a timeout of any building or partial meter and cleared by the next aggregate update.
    ''' </summary>
    Private _IsTimeout As Boolean
    Property IsTimeout() As Boolean
        Get
            Return _IsTimeout
        End Get
        Set(value As Boolean)
            _IsTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the value IsTimeout had just before the latest aggregate update cleared it, so
    ''' listeners can tell whether that update ended a timeout; Nothing until the first update.
    ''' </summary>
    Private _RecoversFromTimeout As Object
    Property RecoversFromTimeout As Object
        Get
            Return _RecoversFromTimeout
        End Get
        Set(value As Object)
            _RecoversFromTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Solar counterpart of IsTimeout, set by the solar timeout handler and cleared by the next
    ''' solar update.
    ''' </summary>
    Private _IsSolarTimeout As Boolean
    Property IsSolarTimeout() As Boolean
        Get
            Return _IsSolarTimeout
        End Get
        Set(value As Boolean)
            _IsSolarTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Value of IsSolarTimeout just before the latest solar update cleared it; Nothing until the
    ''' first solar update.
    ''' </summary>
    Private _RecoversSolarFromTimeout As Object
    Property RecoversSolarFromTimeout As Object
        Get
            Return _RecoversSolarFromTimeout
        End Get
        Set(value As Object)
            _RecoversSolarFromTimeout = value
        End Set
    End Property
    'EVENTI
    Public Delegate Sub OnMeasuresUpdatedEventHandler(Sender As Object)
    ''' <summary>
    ''' Raised with this multimeter as sender, not the meter that reported; the same holds for the
    ''' other three events.
    ''' </summary>
    Public Event OnMeasuresUpdated As OnMeasuresUpdatedEventHandler
    Public Delegate Sub OnSolarMeasuresUpdatedEventHandler(Sender As Object)
    Public Event OnSolarMeasuresUpdated As OnSolarMeasuresUpdatedEventHandler
    Public Delegate Sub OnTimeoutEventHandler(Sender As Object)
    Public Event OnTimeout As OnTimeoutEventHandler
    Public Delegate Sub OnSolarTimeoutEventHandler(Sender As Object)
    Public Event OnSolarTimeout As OnSolarTimeoutEventHandler
    ''' <summary>
    ''' Builds a CGE300 for each stored meter of the installation but CUSTOM, puts it in its slot by
    ''' type and connection, and wires its events to this multimeter.
    ''' </summary>
    Public Sub LoadMeters(InstallationId As Integer)
        ' A new DbStore is made per call. Calling again builds and wires new meters, and a later
        ' row of the same kind overwrites its slot while the earlier meter keeps its handlers.
        For Each row In New DataStore.Models.DbStore().GetAllEnergyAnalyzers(InstallationId)
            ' CUSTOM rows are matched by the enum's name as stored in the row and get no meter at
            ' all.
            If row.Type = IEnergyAnalyzer.MODELS.CUSTOM.ToString() Then Continue For
            Dim Meter As New CGE300(row)
            Select Case Meter.Setup.Type
                ' Solar meters get only the solar handlers; Continue For skips the shared wiring
                ' at the end of the loop.
                Case IEnergyAnalyzer.MODELS.SOLAR
                    SolarMeter = Meter
                    AddHandler Meter.OnMeasuresUpdated, AddressOf SolarMeter_OnMeasuresUpdated
                    AddHandler CType(Meter, IEnergyAnalyzer).OnTimeOut, AddressOf Meter_OnSolarTimeOut
                    Continue For
                Case IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING, IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING_EV
                    BuildingMeter = Meter
                Case Else
                    ' Any other type is treated as a partial meter and placed by connection. A
                    ' connection outside these four leaves it in no slot, yet it is still wired
                    ' below, and its reports set no flag.
                    Select Case Meter.Setup.Connection
                        Case IInstallation.CONNECTIONS.R
                            PartialMeterR = Meter
                        Case IInstallation.CONNECTIONS.S
                            PartialMeterS = Meter
                        Case IInstallation.CONNECTIONS.T
                            PartialMeterT = Meter
                        Case IInstallation.CONNECTIONS.TRIPHASIC
                            PartialTriphasicMeter = Meter
                    End Select
            End Select
            AddHandler Meter.OnMeasuresUpdated, AddressOf BuildingMeter_OnMeasuresUpdated
            AddHandler CType(Meter, IEnergyAnalyzer).OnTimeOut, AddressOf Meter_OnTimeOut
        Next
    End Sub
    ''' <summary>
    ''' Marks the aggregate as timed out, raises OnTimeout and then publishes the meter that timed
    ''' out; as an Async Sub, the raiser of the meter event does not wait for the publish.
    ''' </summary>
    Private Async Sub Meter_OnTimeOut(Sender As Object)
        IsTimeout = True
        RaiseEvent OnTimeout(Me)
        If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishMeter(Sender)
    End Sub
    Private Async Sub Meter_OnSolarTimeOut(Sender As Object)
        IsSolarTimeout = True
        ' Solar currents are forced to 0 so readers of SolarMeter see 0 rather than the last
        ' reading while it is timed out.
        SolarMeter.Phase1.Current = 0
        SolarMeter.Phase2.Current = 0
        SolarMeter.Phase3.Current = 0
        RaiseEvent OnSolarTimeout(Me)
        If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishMeter(Sender)
    End Sub
    ''' <summary>
    ''' Per-meter freshness flags. Each is set when its meter reports and cleared only when that
    ''' reading is used in an aggregate update, so a reading waits across calls until the readings
    ''' it pairs with arrive.
    ''' </summary>
    Dim BuildingMeterUpdated As Boolean
    Dim PartialMeterRUpdated As Boolean
    Dim PartialMeterSUpdated As Boolean
    Dim PartialMeterTUpdated As Boolean
    Dim PartialTriphasicMeterUpdated As Boolean
    Private Async Sub BuildingMeter_OnMeasuresUpdated(Sender As Object)
        If Sender.Equals(BuildingMeter) Then
            BuildingMeterUpdated = True
        End If
        If Sender.Equals(PartialMeterR) Then
            PartialMeterRUpdated = True
        End If
        If Sender.Equals(PartialMeterS) Then
            PartialMeterSUpdated = True
        End If
        If Sender.Equals(PartialMeterT) Then
            PartialMeterTUpdated = True
        End If
        If Sender.Equals(PartialTriphasicMeter) Then
            PartialTriphasicMeterUpdated = True
        End If

        ' Nothing is computed until the building meter has reported; partial flags set before that
        ' stay set and are consumed on its next report.
        If BuildingMeter IsNot Nothing AndAlso BuildingMeterUpdated Then
            Select Case BuildingMeter.Setup.Type
                ' A plain building meter needs no partials: its phases become the aggregate
                ' directly.
                Case IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING
                    Phase1 = BuildingMeter.Phase1
                    Phase2 = BuildingMeter.Phase2
                    Phase3 = BuildingMeter.Phase3
                    BuildingMeterUpdated = False
                    ' IsTimeout is copied before being cleared, so RecoversFromTimeout is True
                    ' only on the first update after a timeout.
                    RecoversFromTimeout = IsTimeout
                    IsTimeout = False
                    RaiseEvent OnMeasuresUpdated(Me)
                Case IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING_EV
                    ' Both the triphasic partial and the building meter must have reported since
                    ' the last event, and whichever reports second triggers the update.
                    If PartialTriphasicMeter IsNot Nothing AndAlso PartialTriphasicMeterUpdated Then
                        ' An ELECTRIC_PARTIAL_BUILDING partial gives the currents directly. An
                        ' ELECTRIC_PARTIAL_EV partial is subtracted from the building reading,
                        ' e.g. building 32 minus partial 10 gives 22 on that phase. Only Current
                        ' changes; other fields of Phase1 to Phase3 keep their earlier values.
                        Select Case PartialTriphasicMeter.Setup.Type
                            Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                Phase1.Current = PartialTriphasicMeter.Phase1.Current
                                Phase2.Current = PartialTriphasicMeter.Phase2.Current
                                Phase3.Current = PartialTriphasicMeter.Phase3.Current
                            Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                Phase1.Current = BuildingMeter.Phase1.Current - PartialTriphasicMeter.Phase1.Current
                                Phase2.Current = BuildingMeter.Phase2.Current - PartialTriphasicMeter.Phase2.Current
                                Phase3.Current = BuildingMeter.Phase3.Current - PartialTriphasicMeter.Phase3.Current
                        End Select
                        BuildingMeterUpdated = False
                        PartialTriphasicMeterUpdated = False
                        RecoversFromTimeout = IsTimeout
                        IsTimeout = False
                        RaiseEvent OnMeasuresUpdated(Me)
                    ElseIf PartialMeterR IsNot Nothing AndAlso PartialMeterS IsNot Nothing AndAlso PartialMeterT IsNot Nothing Then
                        If (PartialMeterRUpdated And PartialMeterSUpdated And PartialMeterTUpdated) Then
                            ' A partial of any other type leaves its phase's Current unchanged,
                            ' yet the event is still raised and all four flags are cleared.
                            Select Case PartialMeterR.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase1.Current = PartialMeterR.Phase1.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase1.Current = BuildingMeter.Phase1.Current - PartialMeterR.Phase1.Current
                            End Select
                            Select Case PartialMeterS.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase2.Current = PartialMeterS.Phase2.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase2.Current = BuildingMeter.Phase2.Current - PartialMeterS.Phase2.Current
                            End Select
                            Select Case PartialMeterT.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase3.Current = PartialMeterT.Phase3.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase3.Current = BuildingMeter.Phase3.Current - PartialMeterT.Phase3.Current
                            End Select
                            BuildingMeterUpdated = False
                            PartialMeterRUpdated = False
                            PartialMeterSUpdated = False
                            PartialMeterTUpdated = False
                            RecoversFromTimeout = IsTimeout
                            IsTimeout = False
                            RaiseEvent OnMeasuresUpdated(Me)
                        End If
                    Else
                        ' With only some single-phase meters present, each fresh one updates
                        ' its phase and raises its own event, so one call can raise up to
                        ' three. Phases without a meter take the building meter's current.
                        If PartialMeterR Is Nothing Then Phase1.Current = BuildingMeter.Phase1.Current
                        If PartialMeterS Is Nothing Then Phase2.Current = BuildingMeter.Phase2.Current
                        If PartialMeterT Is Nothing Then Phase3.Current = BuildingMeter.Phase3.Current
                        ' Each present meter is used only if fresh. The first one clears
                        ' BuildingMeterUpdated, but later blocks do not recheck it, so S and T in
                        ' the same call still subtract the same building reading.
                        If PartialMeterR IsNot Nothing AndAlso PartialMeterRUpdated Then
                            Select Case PartialMeterR.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase1.Current = PartialMeterR.Phase1.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase1.Current = BuildingMeter.Phase1.Current - PartialMeterR.Phase1.Current
                            End Select
                            BuildingMeterUpdated = False
                            PartialMeterRUpdated = False
                            RecoversFromTimeout = IsTimeout
                            IsTimeout = False
                            RaiseEvent OnMeasuresUpdated(Me)
                        End If
                        If PartialMeterS IsNot Nothing AndAlso PartialMeterSUpdated Then
                            Select Case PartialMeterS.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase2.Current = PartialMeterS.Phase2.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase2.Current = BuildingMeter.Phase2.Current - PartialMeterS.Phase2.Current
                            End Select
                            BuildingMeterUpdated = False
                            PartialMeterSUpdated = False
                            RecoversFromTimeout = IsTimeout
                            IsTimeout = False
                            RaiseEvent OnMeasuresUpdated(Me)
                        End If
                        If PartialMeterT IsNot Nothing AndAlso PartialMeterTUpdated Then
                            Select Case PartialMeterT.Setup.Type
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING
                                    Phase3.Current = PartialMeterT.Phase3.Current
                                Case IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                    Phase3.Current = BuildingMeter.Phase3.Current - PartialMeterT.Phase3.Current
                            End Select
                            BuildingMeterUpdated = False
                            PartialMeterTUpdated = False
                            RecoversFromTimeout = IsTimeout
                            IsTimeout = False
                            RaiseEvent OnMeasuresUpdated(Me)
                        End If
                    End If
            End Select
        End If
        ' Publishing happens for every report from a building or partial meter, whether or not an
        ' aggregate event was raised.
        If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishMeter(Sender)
    End Sub
    ''' <summary>
    ''' The solar reading is combined with nothing. Each report clears the solar timeout, recording
    ''' whether there was one, and is passed on at once.
    ''' </summary>
    Private Async Sub SolarMeter_OnMeasuresUpdated(Sender As Object)
        'QUI NON GESTIAMO GLI STRUMENTI PARZIALI PER MOMENTO
        RecoversSolarFromTimeout = IsSolarTimeout
        IsSolarTimeout = False
        RaiseEvent OnSolarMeasuresUpdated(Me)
        If Common.RTNotifier IsNot Nothing Then Await Common.RTNotifier.PublishMeter(Sender)
    End Sub
End Class
