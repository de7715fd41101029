' Keeps the live state of one charger connector and persists it on demand. The constructor turns a
' stored connector row into a ConnectorSetup and expands its connection type into three per-phase
' flags, which ConnectedToPhase reads back. Status changes raise OnStatusChanges. SaveState writes
' transaction, meter and state rows depending on the OCPP command that caused the save.
' OnPilotChanged starts a one-shot timer whose expiry raises OnRequestMeters, so meters are
' requested some seconds after the pilot changes.
Imports System.ComponentModel.DataAnnotations
Public Class Connector
    Implements ICloneable

    Public Property Setup As ConnectorSetup
    Public Event OnRequestMeters(Sender As Object)
    Public Event OnStatusChanges(Sender As Object)

    Public WithEvents tmrRequestMeters As Timers.Timer

    Private _Status As ToolTypes.CURRENT_STATUS
    ''' <summary>
    ''' The setter raises OnStatusChanges only when the value actually differs, so assigning the
    ''' same status twice notifies once.
    ''' </summary>
    Public Property Status As ToolTypes.CURRENT_STATUS
        Get
            Return _Status
        End Get

        Set(value As ToolTypes.CURRENT_STATUS)
            If _Status <> value Then
                _Status = value
                RaiseEvent OnStatusChanges(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property StatusDescription As String
        Get
            Return Status.ToString()
        End Get
    End Property

    <Display(Name:="Error Code")>
    Public Property ErrorCode As ToolTypes.STATUS_ERROR_CODES
    Public ReadOnly Property ErrorCodeDescription As String
        Get
            Return ErrorCode.ToString
        End Get
    End Property

    <Display(Name:="Energy  (Wh)")>
    Public Property Energy As Integer
    <Display(Name:="Inst. Power (W)")>
    Public Property InstantPower As Integer
    <Display(Name:="Charging From")>
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:dd/MM/yyyy HH:mm:ss}")>
    Public Property ChargingFrom As Date?
    <Display(Name:="Charging To")>
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:dd/MM/yyyy HH:mm:ss}")>
    Public Property ChargingEnd As Date?


    Public Property TransactionId As Integer
    Public Property Tag As String
    Public Property EnergyBucket As EnergyBucket = New EnergyBucket
    Public Property IsCharging As Boolean
    Public Property HasToken As Boolean
    ''' <summary>
    ''' Reads ConnectedPhases by index 0, 1 and 2. Exactly one flag set gives that single phase. Any
    ''' other pattern gives TRIPHASIC, including all three set and none set. For example, flags
    ''' (False, True, False) give PHASE2.
    ''' </summary>
    Public ReadOnly Property ConnectedToPhase As IInstallation.PHASES
        Get
            If Setup.ConnectedPhases(0) And Not Setup.ConnectedPhases(1) And Not Setup.ConnectedPhases(2) Then
                Return IInstallation.PHASES.PHASE1
            ElseIf Not Setup.ConnectedPhases(0) And Setup.ConnectedPhases(1) And Not Setup.ConnectedPhases(2) Then
                Return IInstallation.PHASES.PHASE2
            ElseIf Not Setup.ConnectedPhases(0) And Not Setup.ConnectedPhases(1) And Setup.ConnectedPhases(2) Then
                Return IInstallation.PHASES.PHASE3
            Else
                Return IInstallation.PHASES.TRIPHASIC
            End If

        End Get
    End Property
    ''' <summary>
    ''' Both branches return ConnectedToPhase, so the result always equals it.
    ''' </summary>
    Public ReadOnly Property ChargingPhase As IInstallation.PHASES
        Get
            If Me.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then
                Return IInstallation.PHASES.TRIPHASIC
            Else
                Return Me.ConnectedToPhase
            End If

        End Get
    End Property

    Public Property Sibling As Connector
    Public Property LastMeterRegister As Date?
    Public Property IsOCPPChargepointDisconnected As Boolean

    ''' <summary>
    ''' Both Enum.Parse calls throw if the stored ConnectorId or Connection text names no member of
    ''' its enum.
    ''' </summary>
    Sub New(CnSetup As DataStore.Models.Connectors)
        Setup = New ConnectorSetup
        Setup.BoxId = CnSetup.BoxId
        Setup.ConnectorId = System.Enum.Parse(GetType(ConnectorSetup.PLUG_ID), CnSetup.ConnectorId)
        Setup.Connection = System.Enum.Parse(GetType(IInstallation.CONNECTIONS), CnSetup.Connection)
        Setup.MinCurrentSetPoint = CnSetup.MinCurrentSetpoint
        Setup.MaxCurrentSetPoint = CnSetup.MaxCurrentSetpoint
        Setup.Name = CnSetup.Name
        ' The right-hand "=" is a comparison, so Toroidal is True only when the stored value is
        ' exactly 1.
        Setup.Toroidal = CnSetup.Toroidal = 1

        ' MONOPHASIC and R both mark only phase index 0. Any connection value not listed keeps the
        ' all-False default, which ConnectedToPhase reports as TRIPHASIC.
        Select Case Setup.Connection
            Case IInstallation.CONNECTIONS.MONOPHASIC
                Setup.ConnectedPhases(0) = True
                Setup.ConnectedPhases(1) = False
                Setup.ConnectedPhases(2) = False
            Case IInstallation.CONNECTIONS.R
                Setup.ConnectedPhases(0) = True
                Setup.ConnectedPhases(1) = False
                Setup.ConnectedPhases(2) = False
            Case IInstallation.CONNECTIONS.S
                Setup.ConnectedPhases(0) = False
                Setup.ConnectedPhases(1) = True
                Setup.ConnectedPhases(2) = False
            Case IInstallation.CONNECTIONS.T
                Setup.ConnectedPhases(0) = False
                Setup.ConnectedPhases(1) = False
                Setup.ConnectedPhases(2) = True
            Case IInstallation.CONNECTIONS.TRIPHASIC
                Setup.ConnectedPhases(0) = True
                Setup.ConnectedPhases(1) = True
                Setup.ConnectedPhases(2) = True
        End Select
        ' No handler can be subscribed while the constructor runs, so this assignment notifies
        ' nobody.
        Status = ToolTypes.CURRENT_STATUS.Unknown
        ErrorCode = ToolTypes.STATUS_ERROR_CODES.NoError
    End Sub
    ''' <summary>
    ''' This check has a side effect: returning True also restamps LastMeterRegister, so the next
    ''' True comes only after ten more minutes. The first call always returns True. A call nine
    ''' minutes after the last True returns False, and one ten minutes after returns True.
    ''' </summary>
    Function MustPersistMeter() As Boolean
        If Not LastMeterRegister.HasValue OrElse DateDiff(DateInterval.Minute, LastMeterRegister.Value, DateTime.Now) >= 10 Then
            LastMeterRegister = DateTime.Now
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A new DbStore is created on every call. Ev.Event must name an IOCPPCommand.COMMANDS member,
    ''' or Enum.Parse throws. Commands other than the three handled cases write nothing beyond the
    ''' log line.
    ''' </summary>
    Sub SaveState(Ev As DataStore.Models.Events)
        Dim db As DataStore.Models.DbStore = New DataStore.Models.DbStore
        Log.Info($"Connector {Setup.BoxId}:{Setup.ConnectorId} -> {EnergyBucket.ConsumedPower}A/{Energy}W/h #{TransactionId} (From:{ChargingFrom} To:{ChargingEnd})")
        Select Case System.Enum.Parse(GetType(IOCPPCommand.COMMANDS), Ev.Event)
            Case IOCPPCommand.COMMANDS.START_TRANSACTION
                ' A TransactionId of zero or less means no transaction is known, so nothing is
                ' written.
                If TransactionId > 0 Then
                    Dim Tx As DataStore.Models.Transactions = New DataStore.Models.Transactions
                    Tx.TransactionId = TransactionId
                    Tx.Tag = Tag
                    Tx.Energy = Energy
                    ' From and To stay unset when their dates are empty; dates are stored as
                    ' "yyyy-MM-dd HH:mm:ss" text.
                    If ChargingFrom.HasValue Then Tx.From = ChargingFrom?.ToString("yyyy-MM-dd HH:mm:ss")
                    If ChargingEnd.HasValue Then Tx.To = ChargingEnd?.ToString("yyyy-MM-dd HH:mm:ss")
                    Tx.Connector = Setup.ConnectorId
                    Tx.BoxId = Setup.BoxId
                    db.UpdateTransaction(Tx)
                End If

            Case IOCPPCommand.COMMANDS.METER_VALUES, IOCPPCommand.COMMANDS.STOP_TRANSACTION
                If TransactionId > 0 Then
                    Dim Tx As DataStore.Models.Transactions = New DataStore.Models.Transactions
                    Tx.TransactionId = TransactionId
                    Tx.Tag = Tag
                    Tx.Energy = Energy
                    If ChargingFrom.HasValue Then Tx.From = ChargingFrom?.ToString("yyyy-MM-dd HH:mm:ss")
                    If ChargingEnd.HasValue Then Tx.To = ChargingEnd?.ToString("yyyy-MM-dd HH:mm:ss")
                    Tx.Connector = Setup.ConnectorId
                    Tx.BoxId = Setup.BoxId
                    db.UpdateTransaction(Tx)

                    ' Besides the transaction update, meter and stop events also append one meter
                    ' row, tied to the triggering event by its Id.
                    Dim MV As DataStore.Models.MeterValues = New DataStore.Models.MeterValues
                    MV.EventId = Ev.Id
                    MV.BoxId = Ev.BoxId
                    MV.Connector = Setup.ConnectorId
                    MV.TransactionId = TransactionId
                    MV.Power = EnergyBucket.ConsumedPower
                    MV.Energy = Energy
                    ' This needs ChargingEnd to have a value; reading .Value on an empty nullable
                    ' throws InvalidOperationException.
                    MV.Timestamp = ChargingEnd.Value.ToString("yyyy-MM-dd HH:mm:ss")
                    db.AddMeterValue(MV)
                End If

            ' State rows are written whether or not a transaction is active.
            Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                Dim ConnState As DataStore.Models.ConnectorsState = New DataStore.Models.ConnectorsState
                ConnState.EventId = Ev.Id
                ConnState.BoxId = Ev.BoxId
                ConnState.Connector = Setup.ConnectorId
                ConnState.Status = Status.ToString
                ConnState.ErrorCode = ErrorCode.ToString
                db.AddConnectorState(ConnState)
                Log.Info($"Connector {Setup.BoxId}:{Setup.ConnectorId} -> {Status}/{ErrorCode}")

        End Select
    End Sub

    Event TriggerRequest(Sender As Object, Trigger As CPTriggerMessage.TriggerMessageRequest.TRIGGER_MESSAGES)
    ''' <summary>
    ''' AwaitCarReponse is in seconds, hence the multiplication by 1000. With AutoReset False the
    ''' timer fires once. Assigning a new timer to the WithEvents field moves the Elapsed handler
    ''' onto it.
    ''' </summary>
    Sub OnPilotChanged(Sender As Object)
        tmrRequestMeters = New Timers.Timer
        tmrRequestMeters.AutoReset = False
        tmrRequestMeters.Interval = CPTunning.AwaitCarReponse * 1000
        tmrRequestMeters.Start()

    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so OnRequestMeters handlers run
    ''' off the caller's thread.
    ''' </summary>
    Private Sub tmrRequestMeters_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tmrRequestMeters.Elapsed
        tmrRequestMeters.Stop()
        RaiseEvent OnRequestMeters(Me)
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow. The clone shares Setup, EnergyBucket, Sibling and the timer
    ''' object with the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
