Imports BriroRo.Common
Imports DataStore.Models
Imports NLog
Imports WebSocket4Net

''' <summary>
''' Represents one charge point and relays OCPP traffic between three sides. The first is the device
''' itself, reached over a card bus when Address is above 0, or over its own OCPP socket when
''' Address is 0. The second is an optional upstream server reached through OCPPProvider when
''' ServerURI is set. The third is local state held in Connectors, the database, RTNotifier and the
''' installation balancer.
''' </summary>
Public Class ChargePoint
    Implements ICardSubscriptor

    ''' <summary>
    ''' Starts as UNKNOWN. ProcessCard sets DISCONNECTED on a timeout answer and CONNECTED on any
    ''' other answer. For socket points, SetOCPPChannel and the socket-closed handler set it
    ''' instead. While DISCONNECTED, AddChargePointTask drops every bus command except RESET.
    ''' </summary>
    Public Enum BUS_CONNECTION_STATE
        UNKNOWN = 0
        DISCONNECTED = 1
        CONNECTED = 2
    End Enum

    ''' <summary>
    ''' Values of payload byte 0 of bus cards, dispatched in ProcessCard. 10 carries a request
    ''' raised by the device, 11 acknowledges a command sent to it, and 12 returns the decoded
    ''' answer to a relayed command. Any other value raises BAD_EM_FLAG. GenerateProfileCard also
    ''' uses 10 as the profile payload.
    ''' </summary>
    Public Enum TRANSACTION_TYPES As Byte
        ACTION_REQUEST = 10
        ACTION_RESPONSE = 11
        EXTERNAL_ACTION = 12
    End Enum
    ''' <summary>
    ''' Built once in the constructor from the Points row. BoxId, Address, Channel and ServerURI
    ''' drive every routing choice in this class. FirmwareVersion is rewritten on each boot
    ''' notification.
    ''' </summary>
    Public Setup As ChargePointSetup
    ''' <summary>
    ''' Indexed by OCPP connector id minus one, so connector 1 is Connectors(0). The message
    ''' handlers range-check the id against Count before indexing.
    ''' </summary>
    Public Property Connectors As List(Of Connector)
    Public ReadOnly Property Id As Byte Implements ICardSubscriptor.Id
        Get
            Return Setup.Id
        End Get
    End Property
    ''' <summary>
    ''' Commands exchanged with the upstream server that are still in flight. Entries are added
    ''' before encoding and removed when the provider reports the matching response received or
    ''' sent. The list is cleared on socket close and on a device boot.
    ''' </summary>
    Public Property OCPPServerTasks As List(Of IOCPPCommand) = New List(Of IOCPPCommand)
    ''' <summary>
    ''' Commands sent to a bus device and waiting for an answer. ProcessCard finds them by TicketId
    ''' when ACTION_RESPONSE or EXTERNAL_ACTION cards arrive, so a ticket must identify one entry.
    ''' </summary>
    Public Property ChargePointTasks As List(Of IOCPPCommand) = New List(Of IOCPPCommand)
    Public Property BusConnectionState As BUS_CONNECTION_STATE = BUS_CONNECTION_STATE.UNKNOWN
    ''' <summary>
    ''' Client for the upstream server. Its events reach the OCPPProvider_ handlers through
    ''' WithEvents, and the constructor sets its Owner to BoxId.
    ''' </summary>
    Public WithEvents OCPPProvider As OCPPProviderClient = New OCPPProviderClient
    ''' <summary>
    ''' Socket of a point that speaks OCPP directly. It is Nothing until SetOCPPChannel runs and
    ''' again after the socket closes, so senders test it before use.
    ''' </summary>
    Public Property OCPPChannel As OCPPChargePointClient
    Private Db As New DbStore
    ''' <summary>
    ''' Looks up the owning installation by Setup.InstallationId on each access, so it always
    ''' reflects what InstallationsManager currently holds.
    ''' </summary>
    Private ReadOnly Property MyInstall As Installation
        Get
            Return InstallationsManager.Installations(Setup.InstallationId)
        End Get
    End Property

    ''' <summary>
    ''' Address 0 marks a point that speaks OCPP over its own socket. Any positive address marks a
    ''' bus slave polled through a card manager.
    ''' </summary>
    Public ReadOnly Property IsConnectedByOCPP As Boolean
        Get
            Return (Setup.Address = 0)
        End Get
    End Property
    ''' <summary>
    ''' Tests only that a server URI is configured, not that the socket is open. The Process*
    ''' methods use it to choose between forwarding upstream and answering locally.
    ''' </summary>
    Public ReadOnly Property IsConnectedToOcppServer As Boolean
        Get
            Return Setup.ServerURI IsNot Nothing AndAlso Not String.IsNullOrEmpty(Setup.ServerURI)
        End Get
    End Property


    ''' <summary>
    ''' Latches while cards with an unknown transaction type arrive. BAD_EM_FLAG is therefore added
    ''' once, and the next card of a known type clears it.
    ''' </summary>
    Public Property BadParameters As Boolean = False

    ''' <summary>
    ''' When true, the next ACTION_REQUEST card triggers GetConnectorsState and resets the flag. It
    ''' is set when the bus reconnects and cleared after a boot notification card.
    ''' </summary>
    Private Property RequestConnectorsState As Boolean = True
    ''' <summary>
    ''' Time of the last non-timeout answer, recorded only while the system clock is valid. Timeout
    ''' cards measure the NO_CONNECTION_OR_INACTIVITY window from it.
    ''' </summary>
    Private Property DisconnectedMinutesFrom As DateTime?
    ''' <summary>
    ''' Counted in whole minutes with DateDiff(DateInterval.Minute, ...). It serves both the
    ''' inactivity check in OnElapsedMinute and the long-timeout log in ProcessCard.
    ''' </summary>
    Const NO_CONNECTION_OR_INACTIVITY As Integer = 13   'If you change it, also change in Connector.vb
    ''' <summary>
    ''' Time the last card of any kind was processed. It stays Nothing until the first card arrives,
    ''' so a point that has never answered does not trip the inactivity reboot.
    ''' </summary>
    Private Property LastCardFrom As DateTime?

    ''' <summary>
    ''' Copies the database row into Setup and builds a Connector for each connector row of the box.
    ''' For bus points it also registers with a card manager and the minute clock. Protocol must
    ''' name an IProtocol.PROTOCOLS member, or Enum.Parse throws. The local Db variable shadows the
    ''' Db field here.
    ''' </summary>
    Public Sub New(CPSetup As Points)

        Dim Db As New DbStore
        Setup = New ChargePointSetup With {
          .Id = CPSetup.Id,
          .BoxId = CPSetup.BoxId,
          .Address = CPSetup.Address,
          .Channel = CPSetup.Channel,
          .InstallationId = CPSetup.InstallationId,
          .IpAddress = CPSetup.IpAddress,
          .Protocol = [Enum].Parse(GetType(IProtocol.PROTOCOLS), CPSetup.Protocol),
          .ServerURI = CPSetup.ServerUri,
          .VendorName = CPSetup.VendorName,
          .VendorModel = CPSetup.VendorModel,
          .PollingInterval = CPSetup.PollingInterval,
          .MaxBoxCurrent = CPSetup.MaxBoxCurrent,
          .FirmwareVersion = CPSetup.Firmware,
          .Enabled = CPSetup.Enabled
        }
        ' A URI ending in '/' is treated as a base and gets BoxId appended, so BoxId 'A1' turns
        ' 'x/' into 'x/A1'. A URI without a trailing slash is used as given.
        If Not String.IsNullOrEmpty(Setup.ServerURI) AndAlso Setup.ServerURI.Substring(Setup.ServerURI.Count - 1) = "/" Then
            Setup.ServerURI &= Setup.BoxId
        End If
        OCPPProvider.Owner = CPSetup.BoxId

        Connectors = New List(Of Connector)
        'Connector setup
        Dim RTCs = Db.GetConnectors(Setup.BoxId)
        For Each Con In RTCs
            Connectors.Add(New Connector(Con))
        Next
        ' Only a two-connector point links its connectors as siblings and pushes the box current
        ' limit down to each. With any other connector count, neither is set here.
        If Connectors.Count = 2 Then
            Connectors(0).Setup.MaxBoxCurrent = Setup.MaxBoxCurrent
            Connectors(0).Sibling = Connectors(1)
            Connectors(1).Setup.MaxBoxCurrent = Setup.MaxBoxCurrent
            Connectors(1).Sibling = Connectors(0)
        End If
        ' ConnectorsNumber mirrors Connectors.Count and bounds the index loops in ProcessCard,
        ' SetOCPPChannel and the socket-closed handler.
        Setup.ConnectorsNumber = Connectors.Count
        ' Socket points (Address 0) are neither registered with a card manager nor watched by the
        ' minute clock, so LastCardFrom and the inactivity reboot apply to bus points only.
        If Setup.Address > 0 Then
            ' When the first card manager runs on a serial server, every bus point registers there
            ' whatever its own Channel. Otherwise the manager matching Setup.Channel is used.
            If CardsManager.Managers(0).ChannelId = CHANNELS.SERIAL_SERVER Then
                CardsManager.GetManager(CHANNELS.SERIAL_SERVER).Register(Me)
            Else
                CardsManager.GetManager(CType(Setup.Channel, CHANNELS)).Register(Me)
            End If
            LastCardFrom = Nothing
            DisconnectedMinutesFrom = Nothing
            AddHandler Clock.OnMinuteElapsed, AddressOf OnElapsedMinute

        End If
        ' Connectors raise OnRequestMeters to ask for fresh readings. The handler turns this into
        ' a MeterValues trigger for that connector.
        For Each Conector In Connectors
            AddHandler Conector.OnRequestMeters, AddressOf OnConnectorRequestMeters
        Next
    End Sub

#Region "Charge Point Commands Helpers"

    ''' <summary>
    ''' Each Cmd* helper follows one pattern. It takes a fresh ticket from TicketManager, fills the
    ''' request, logs it and hands it to AddChargePointTask, which routes it over the socket or the
    ''' bus. The returned True means only that the command was passed on; the device answer arrives
    ''' later, matched by ticket. Optional numeric arguments left as Nothing arrive as 0.
    ''' </summary>
    Public Function CmdClearChargingProfile(Optional Id As Integer = 0, Optional ConnectorId As Byte = 0, Optional ChargingProfilePurpose As CPChargingProfile.CHARGE_PROFILE_PURPOSE = CPChargingProfile.CHARGE_PROFILE_PURPOSE.ChargePointMaxProfile, Optional StackLevel As Integer = Nothing) As Boolean
        Dim ClearCmd As New CPClearChargingProfile With {.TicketId = TicketManager.GetTicket()}
        ClearCmd.Request.Id = CUInt(Id)
        ClearCmd.Request.ConnectorId = ConnectorId
        ClearCmd.Request.ChargingProfilePurpose = ChargingProfilePurpose
        ClearCmd.Request.StackLevel = StackLevel
        Log.Info($"Generate {ClearCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {ClearCmd.TicketId}")
        AddChargePointTask(ClearCmd)
        Return True

    End Function

    Public Function CmdSetChargingProfile(ConnectorId As Byte, CsChargingProfiles As CPChargingProfile) As Boolean
        Dim ProfileCmd As New CPSetChargingProfile With {.TicketId = TicketManager.GetTicket()}
        ProfileCmd.Request.ConnectorId = ConnectorId
        ProfileCmd.Request.CsChargingProfiles = CsChargingProfiles
        Log.Info($"Generate {ProfileCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {ProfileCmd.TicketId}")
        AddChargePointTask(ProfileCmd)
        Return True

    End Function

    Public Function CmdGetConfiguration(Key As String) As Boolean
        Dim ConfigurationCmd As New CPGetConfiguration With {.TicketId = TicketManager.GetTicket()}
        ConfigurationCmd.Request.Key = New List(Of CPKeyValue.KEY_REQUESTED)
        ' Key must match a KEY_REQUESTED member name exactly; Enum.Parse is case-sensitive here
        ' and throws otherwise, before anything is queued. A single key is requested per call.
        ConfigurationCmd.Request.Key.Add([Enum].Parse(Of CPKeyValue.KEY_REQUESTED)(Key))
        Log.Info($"Generate {ConfigurationCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {ConfigurationCmd.TicketId}")
        AddChargePointTask(ConfigurationCmd)
        Return True

    End Function


    Public Function CmdCancelReservation(ReservationId As Integer) As Boolean
        Dim CancelReservationCmd As New CPCancelReservation With {.TicketId = TicketManager.GetTicket()}
        ' A negative ReservationId makes the UInteger conversion throw OverflowException, so the
        ' command is never queued.
        CancelReservationCmd.Request.ReservationId = CType(ReservationId, UInteger)
        Log.Info($"Generate {CancelReservationCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {CancelReservationCmd.TicketId}")
        AddChargePointTask(CancelReservationCmd)
        Return True

    End Function
    Public Function CmdChangeAvailability(ConnectorId As Byte, Type As CPChangeAvailability.ChangeAvailabilityRequest.AVAILABILITY_TYPE) As Boolean
        Dim AvailabilityCmd As New CPChangeAvailability With {.TicketId = TicketManager.GetTicket()}
        AvailabilityCmd.Request.ConnectorId = ConnectorId
        AvailabilityCmd.Request.Type = Type
        Log.Info($"Generate {AvailabilityCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {AvailabilityCmd.TicketId}")
        AddChargePointTask(AvailabilityCmd)
        Return True

    End Function

    Public Function CmdSendLocalList(ListVersion As UInteger, LocalAuthList As CPAuthorizationData, UpdateType As CPSendLocalList.SendLocalListRequest.UPDATE_TYPE) As Boolean
        Dim LocalListCmd As New CPSendLocalList With {.TicketId = TicketManager.GetTicket()}
        LocalListCmd.Request.ListVersion = ListVersion
        ' Adds exactly one authorization entry to the new request, so each call sends a list of
        ' one.
        LocalListCmd.Request.LocalAuthorizationList.Add(LocalAuthList)
        LocalListCmd.Request.UpdateType = UpdateType
        Log.Info($"Generate {LocalListCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {LocalListCmd.TicketId}")
        AddChargePointTask(LocalListCmd)
        Return True

    End Function
    ''' <summary>
    ''' The value travels as its decimal string, so 60 becomes "60". ProcessCard calls this after
    ''' the device acknowledges a boot answer, to push CPTunning.MeterValueSampleInterval.
    ''' </summary>
    Public Function CmdChangeConfiguration(Key As CPKeyValue.KEY_REQUESTED, Value As Integer) As Boolean
        Dim CmdChangeConfig As New CPChangeConfiguration With {.TicketId = TicketManager.GetTicket()}
        CmdChangeConfig.Request.Key = Key
        CmdChangeConfig.Request.Value = Value.ToString()
        Log.Info($"Generate {CmdChangeConfig.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {CmdChangeConfig.TicketId}")
        AddChargePointTask(CmdChangeConfig)
        Return True

    End Function
    Public Function CmdRemoteStart(ConnectorId As Byte, IdTag As String, Optional ChargingProfile As CPChargingProfile = Nothing) As Boolean
        Dim RemoteStartCmd As New CPRemoteStart With {.TicketId = TicketManager.GetTicket()}
        RemoteStartCmd.Request.ConnectorId = ConnectorId
        RemoteStartCmd.Request.IdTag = IdTag
        RemoteStartCmd.Request.ChargingProfile = ChargingProfile
        Log.Info($"Generate {RemoteStartCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {RemoteStartCmd.TicketId}")
        AddChargePointTask(RemoteStartCmd)
        Return True
    End Function
    Public Function CmdRemoteStop(TransactionId As Integer) As Boolean
        Dim RemoteStopCmd As New CPRemoteStop With {.TicketId = TicketManager.GetTicket()}
        RemoteStopCmd.Request.TransactionId = TransactionId
        Log.Info($"Generate {RemoteStopCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {RemoteStopCmd.TicketId}")
        AddChargePointTask(RemoteStopCmd)
        Return True
    End Function

    Public Function CmdReserveNow(ConnectorId As Byte, ExpiryDate As DateTime, IdTag As String, ReservationId As Integer, Optional ParentIdTag As String = Nothing) As Boolean
        Dim ReserveCmd As New CPReserveNow With {.TicketId = TicketManager.GetTicket()}
        ReserveCmd.Request.ConnectorId = ConnectorId
        ReserveCmd.Request.ExpiryDate = ExpiryDate
        ReserveCmd.Request.IdTag = IdTag
        ReserveCmd.Request.ReservationId = CType(ReservationId, UInteger)
        ReserveCmd.Request.ParentIdTag = ParentIdTag
        Log.Info($"Generate {ReserveCmd.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {ReserveCmd.TicketId}")
        AddChargePointTask(ReserveCmd)
        Return True
    End Function


    ''' <summary>
    ''' Logged as a warning that mentions a communication error. RESET is the only command
    ''' AddChargePointTask still sends to a bus point in DISCONNECTED state.
    ''' </summary>
    Public Function CmdReset(ResetType As CPReset.ResetRequest.RESET_TYPE) As Boolean
        Dim Command As New CPReset With {.TicketId = TicketManager.GetTicket()}
        Command.Request.Type = ResetType
        Log.Warn($"Generate {Command.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {Command.TicketId} by Error Communication")
        AddChargePointTask(Command)
        Return True
    End Function

    ''' <summary>
    ''' ConnectorId defaults to 0 because the optional Byte is Nothing. ForceBootNotification uses
    ''' that default for a point-wide BootNotification trigger.
    ''' </summary>
    Public Function CmdTriggerMessage(RequestedMessage As CPTriggerMessage.TriggerMessageRequest.TRIGGER_MESSAGES, Optional ConnectorId As Byte = Nothing) As Boolean
        Dim TriggerMessage As New CPTriggerMessage With {.TicketId = TicketManager.GetTicket()}
        TriggerMessage.Request.RequestedMessage = RequestedMessage
        TriggerMessage.Request.ConnectorId = ConnectorId
        Log.Info($"Generate {TriggerMessage.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {TriggerMessage.TicketId}")
        AddChargePointTask(TriggerMessage)
        Return True
    End Function

    Public Function CmdUnlock(ConnectorId As Byte) As Boolean
        Dim Unlock As New CPUnlock With {.TicketId = TicketManager.GetTicket()}
        Unlock.Request.ConnectorId = ConnectorId
        Log.Info($"Generate {Unlock.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {Unlock.TicketId}")
        AddChargePointTask(Unlock)
        Return True
    End Function

    ''' <summary>
    ''' Local answer used when no server URI is configured. It accepts every boot, sends the current
    ''' local time and a fixed Interval of 600, and returns the same command object to the device
    ''' through AddChargePointTask.
    ''' </summary>
    Public Function AnsBoot(Boot As CPBoot) As Boolean

        Boot.Response = New CPBoot.BootResponse With {
            .CurrentTime = Date.Now,
            .Interval = 600,
            .Status = CPBoot.BootResponse.BOOT_STATUS.Accepted
        }
        Log.Info($"Generate Answer to Event {Boot.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {Boot.TicketId}")
        AddChargePointTask(Boot)
        Return True

    End Function
    ''' <summary>
    ''' The Ans* helpers reuse the incoming request object, attach a response and send that same
    ''' object back through AddChargePointTask. On the bus it enters ChargePointTasks under the
    ''' request's ticket and stays there until the device acknowledges it.
    ''' </summary>
    Public Function AnsStatusNotification(StatusNotification As CPStatusNotification) As Boolean
        StatusNotification.Response = New CPStatusNotification.StatusNotificationResponse
        Log.Info($"Generate Answer to Event {StatusNotification.OCPPCommand.ToString()} to Point {Setup.BoxId} / {CType(StatusNotification.Request.ConnectorId, ConnectorSetup.PLUG_ID)} with Ticket {StatusNotification.TicketId}")
        AddChargePointTask(StatusNotification)
        Return True
    End Function
    ''' <summary>
    ''' Without a server, every tag is accepted with an expiry one year ahead. There is no tag
    ''' lookup here.
    ''' </summary>
    Public Function AnsAuthorize(Authorize As CPAuthorize) As Boolean
        Authorize.Response = New CPAuthorize.AuthorizeResponse
        Dim Response = Authorize.Response
        Response.IdTagInfo = New CPIdTagInfo
        Response.IdTagInfo.ExpiryDate = Date.Now.AddYears(1)
        Response.IdTagInfo.Status = CPIdTagInfo.IDTAG_STATUS.Accepted
        Log.Info($"Generate Answer to Event {Authorize.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {Authorize.TicketId}")
        AddChargePointTask(Authorize)
        Return True
    End Function
    Public Function AnsHeartBeat(Heartbeat As CPHeartbeat) As Boolean
        Heartbeat.Response = New CPHeartbeat.HeartbeatResponse
        Dim Result = Heartbeat.Response
        Result.CurrentTime = DateTime.Now
        Log.Info($"Generate Answer to Event {Heartbeat.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {Heartbeat.TicketId}")
        AddChargePointTask(Heartbeat)
        Return True
    End Function
    Public Function AnsMeterValues(MeterValues As CPMeterValues) As Boolean
        MeterValues.Response = New CPMeterValues.MeterValuesResponse
        Log.Info($"Generate Answer to Event {MeterValues.OCPPCommand.ToString()} to Point {Setup.BoxId} / {CType(MeterValues.Request.ConnectorId, ConnectorSetup.PLUG_ID)} with Ticket {MeterValues.TicketId}")
        AddChargePointTask(MeterValues)
        Return True
    End Function
    Public Function AnsStopTransaction(StopTransaction As CPStopTransaction) As Boolean
        StopTransaction.Response = New CPStopTransaction.StopTransactionResponse
        Log.Info($"Generate Answer to Event {StopTransaction.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {StopTransaction.TicketId}")
        AddChargePointTask(StopTransaction)
        Return True
    End Function
    ''' <summary>
    ''' A transaction id is drawn from TicketManager whether or not the start is accepted.
    ''' AddChargePointTask then runs UpdateStateByInternalResponse, which copies that id into the
    ''' connector. The only caller in this class uses the default Accepted = True.
    ''' </summary>
    Public Function AnsStartTransaction(StartTransaction As CPStartTransaction, Optional Accepted As Boolean = True) As Boolean
        StartTransaction.Response = New CPStartTransaction.StartTransactionResponse
        Dim Response = StartTransaction.Response
        Response.IdTagInfo = New CPIdTagInfo
        If Accepted Then
            Response.IdTagInfo.Status = CPIdTagInfo.IDTAG_STATUS.Accepted
        Else
            Response.IdTagInfo.Status = CPIdTagInfo.IDTAG_STATUS.Invalid
        End If
        Response.TransactionId = TicketManager.GetIdTransaction()
        Log.Info($"Generate to Event Answer {StartTransaction.OCPPCommand.ToString()} to Point {Setup.BoxId} with Ticket {StartTransaction.TicketId}")
        AddChargePointTask(StartTransaction)
        Return True
    End Function

    ''' <summary>
    ''' Sent upstream rather than to the device, and only when a server URI is configured. Otherwise
    ''' the command is built and logged but not sent anywhere.
    ''' </summary>
    Public Function CmdFirmwareStatusNotification(Status As CPFirmwareStatusNotification.FIRMWARE_STATUS_CODES) As Boolean
        Dim FirmwareCmd As New CPFirmwareStatusNotification With {.TicketId = TicketManager.GetTicket()}
        FirmwareCmd.Request.Status = Status
        Log.Info($"Generate {FirmwareCmd.OCPPCommand.ToString()} to OCPPServer with Ticket {FirmwareCmd.TicketId}")
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(FirmwareCmd)
        End If

        Return True
    End Function

    Public Function CmdDiagnosticsStatusNotification(Status As CPDiagnosticsStatusNotification.DIAGNOSTICS_STATUS_CODES) As Boolean
        Dim DiagnosticsCmd As New CPDiagnosticsStatusNotification With {.TicketId = TicketManager.GetTicket()}
        DiagnosticsCmd.Request.Status = Status
        Log.Info($"Generate {DiagnosticsCmd.OCPPCommand.ToString()} to OCPPServer with Ticket {DiagnosticsCmd.TicketId}")
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(DiagnosticsCmd)
        End If

        Return True
    End Function
#End Region

#Region "Charge Point Commands"
    ''' <summary>
    ''' Pure builder with no side effects. Numeric optionals left as Nothing become 0, and
    ''' StartSchedule becomes DateTime.MinValue. A negative Duration makes the UInteger conversion
    ''' throw.
    ''' </summary>
    Public Function GenerateChargingSchedule(ChargingRateUnit As CPChargingSchedule.CHARGING_RATE_UNIT, ChargingSchedulePeriod As List(Of CPChargingSchedulePeriod), Optional Duration As Integer = Nothing, Optional StartSchedule As DateTime = Nothing, Optional MinChargingRate As Integer = Nothing) As CPChargingSchedule
        Dim Result As New CPChargingSchedule
        Result.Duration = CType(Duration, UInteger)
        Result.StartSchedule = StartSchedule
        Result.ChargingRateUnit = ChargingRateUnit
        Result.ChargingSchedulePeriod = ChargingSchedulePeriod
        Result.MinChargingRate = MinChargingRate
        Return Result
    End Function

    ''' <summary>
    ''' Builds a profile without sending it; pass the result to CmdSetChargingProfile.
    ''' RecurrencyKind defaults to Daily whatever the kind, and omitted ValidFrom and ValidTo are
    ''' DateTime.MinValue. A negative ChargingProfileId makes CUInt throw.
    ''' </summary>
    Public Function GenerateChargingProfile(ChargingProfileId As Integer, StackLevel As Integer, ChargingProfilePurpose As CPChargingProfile.CHARGE_PROFILE_PURPOSE, ChargingProfileKind As CPChargingProfile.CHARGE_PROFILE_KIND, ChargingSchedule As CPChargingSchedule, Optional TransactionId As Integer = Nothing, Optional RecurrencyKind As CPChargingProfile.CHARGE_PROFILE_RECURRENCY_KIND = CPChargingProfile.CHARGE_PROFILE_RECURRENCY_KIND.Daily, Optional ValidFrom As DateTime = Nothing, Optional ValidTo As DateTime = Nothing) As CPChargingProfile
        Dim Result As New CPChargingProfile
        Result.ChargingProfileId = CUInt(ChargingProfileId)
        Result.TransactionId = TransactionId
        Result.StackLevel = StackLevel
        Result.ChargingProfilePurpose = ChargingProfilePurpose
        Result.ChargingProfileKind = ChargingProfileKind
        Result.RecurrencyKind = RecurrencyKind
        Result.ValidFrom = ValidFrom
        Result.ValidTo = ValidTo
        Result.ChargingSchedule = ChargingSchedule
        Return Result
    End Function

    ''' <summary>
    ''' NumberPhases defaults to 0 and must fit in a Byte (0 to 255). StartPeriod must be
    ''' non-negative, or the conversions throw OverflowException.
    ''' </summary>
    Public Function GenerateChargingSchedulePeriod(StartPeriod As Integer, Limit As Integer, Optional NumberPhases As Integer = Nothing) As CPChargingSchedulePeriod

        Dim Result As New CPChargingSchedulePeriod
        Result.StartPeriod = CUInt(StartPeriod)
        Result.Limit = Limit
        Result.NumberPhases = CByte(NumberPhases)
        Return Result
    End Function

#End Region

#Region "Charge Point Task Processor"
    ''' <summary>
    ''' Single exit toward the device. If UpdateStateByExternalRequest handles the command itself
    ''' (returns False), nothing is sent. Otherwise a socket point encodes the command on
    ''' OCPPChannel if one is open, and a bus point records it and sends it as a card.
    ''' UpdateStateByInternalResponse then runs in both cases, even when no socket was open.
    ''' </summary>
    Private Sub AddChargePointTask(Cmd As IOCPPCommand)   'Peticion a cargador
        If UpdateStateByExternalRequest(Cmd) Then
            If IsConnectedByOCPP Then
                If OCPPChannel IsNot Nothing Then
                    OCPPChannel.Encode(Cmd)
                End If
            Else

                ' A dropped command is neither queued nor retried, and the later state update is
                ' skipped too. RESET is still sent while the point is disconnected.
                If BusConnectionState = BUS_CONNECTION_STATE.DISCONNECTED And Cmd.OCPPCommand <> IOCPPCommand.COMMANDS.RESET Then
                    Log.Trace($"CP {Setup.BoxId} ignore card command {Cmd.OCPPCommand} because is DISCONNECTED")
                    Return
                End If

                ' The command must be in ChargePointTasks before the card goes out, because
                ' ProcessCard matches ACTION_RESPONSE and EXTERNAL_ACTION answers against this
                ' list by TicketId.
                ChargePointTasks.Add(Cmd)
                Dim CommandCard As New CardCommand With {
                    .Owner = Setup.Id,
                    .TicketId = Cmd.TicketId,
                    .Payload = Cmd.EncodeBin
                }
                SendCard(CommandCard)
                Log.Trace($"CP {Setup.BoxId} Sends a card command {Cmd.OCPPCommand}")
            End If
            UpdateStateByInternalResponse(Cmd)

        End If
    End Sub

    ''' <summary>
    ''' Forwards a device request upstream. If the provider is down, it starts a connection, or
    ''' waits on one already connecting, blocking the calling thread for up to 2000 ms. If the
    ''' provider is still not connected, the request is not sent, not kept and not answered locally.
    ''' </summary>
    Private Sub AddOCPPServerRequestTask(Cmd As IOCPPCommand)
        If Not OCPPProvider.IsConnected Then
            If OCPPProvider.WebSocketStatus <> WebSocketState.Connecting Then
                Log.Warn($"Retrying to connect to OCPP {Setup.ServerURI}")
                If OCPPProviderConnect() Then
                    Threading.SpinWait.SpinUntil(Function() OCPPProvider.IsConnected, 2000)
                End If
            Else
                Log.Warn($"OCPP to {Setup.ServerURI} is connecting...")
                Threading.SpinWait.SpinUntil(Function() OCPPProvider.IsConnected, 2000)
            End If
        End If
        If OCPPProvider.IsConnected Then
            OCPPServerTasks.Add(Cmd)
            If OCPPProvider IsNot Nothing AndAlso OCPPProvider.IsConnected Then
                OCPPProvider.EncodeRequest(Cmd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the response to a request that came from the server. The command is listed in
    ''' OCPPServerTasks even when nothing can be encoded because the provider is disconnected.
    ''' OnResponseSent removes it, and a socket close clears the list.
    ''' </summary>
    Private Sub AddOCPPServerResponseTask(Cmd As IOCPPCommand)
        OCPPServerTasks.Add(Cmd)
        If OCPPProvider IsNot Nothing AndAlso OCPPProvider.IsConnected Then
            OCPPProvider.EncodeResponse(Cmd)
        End If
    End Sub

    Private Sub RemoveChargePointTask(Cmd As IOCPPCommand)   'Peticion a cargador

        ChargePointTasks.Remove(Cmd)

    End Sub
    Private Sub RemoveOCPPServerTask(Cmd As IOCPPCommand)
        OCPPServerTasks.Remove(Cmd)
    End Sub
#End Region

    ''' <summary>
    ''' Describes this point to the card manager: address, channel, polling interval and protocol,
    ''' all taken from Setup. The payload is the single byte ACTION_REQUEST (10). A PollingInterval
    ''' above 65535 makes the UShort conversion throw.
    ''' </summary>
    Public Function GenerateProfileCard() As CardProfile Implements ICardSubscriptor.GenerateProfileCard
        Dim Profile As New CardProfile With {
              .Owner = Setup.Id,
              .DeviceType = CardProfile.DEVICE_TYPES.CHARGE_POINT,
              .Address = CUShort(Setup.Address),
              .Channel = CByte(Setup.Channel),
              .PollingTime = CType(Setup.PollingInterval, UShort),
              .Protocol = Setup.Protocol
           }
        Profile.Payload = New List(Of Byte) From {CByte(TRANSACTION_TYPES.ACTION_REQUEST)}
        Log.Info($"Generate Profile for Charge Point {Setup.BoxId}")
        Return Profile
    End Function


#Region "Card Subscriptor"
    ''' <summary>
    ''' Routes by Setup.Channel and returns the card manager's result. AddChargePointTask does not
    ''' check that result.
    ''' </summary>
    Private Function SendCard(Card As Card) As Boolean Implements ICardSubscriptor.SendCard
        Return CardsManager.GetManager(CType(Setup.Channel, CHANNELS)).SendCard(Card)
    End Function

#End Region

    ''' <summary>
    ''' Runs each minute for bus points. On a serial-server channel in OnlySTMCommands mode with a
    ''' valid clock, LastCardFrom is refreshed every minute, so the inactivity check cannot fire.
    ''' Otherwise, if the last card came at 10:00, the check fires from 10:13 on and sets the
    ''' installation's StopAndReboot flag.
    ''' </summary>
    Private Sub OnElapsedMinute()
        Dim SerSrv = TryCast(CardsManager.GetManager(CType(Setup.Channel, CHANNELS)).Channel, SerialServerClient)
        If SerSrv IsNot Nothing AndAlso SerSrv.OnlySTMCommands AndAlso LinuxManager.DateTimeIsValid Then
            LastCardFrom = DateTime.Now
        End If

        If LastCardFrom.HasValue Then
            If DateDiff(DateInterval.Minute, LastCardFrom.Value, Date.Now) >= NO_CONNECTION_OR_INACTIVITY Then
                Log.Error($"CP {Setup.BoxId} is no active for a long time (Not data and not timeout). STM profile seems to be corrupted. Trying to reset EM/STM processor.")
                ' The flag is only ever set here, never cleared. The error is logged every minute
                ' while the condition holds.
                If Not MyInstall.StopAndReboot Then MyInstall.StopAndReboot = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies local state after a response has gone to the device; only START_TRANSACTION acts.
    ''' For a valid connector, the id assigned in the response becomes its TransactionId, and the
    ''' request timestamp becomes both ChargingFrom and ChargingEnd. The state is then saved and the
    ''' connector joins the installation balancer.
    ''' </summary>
    Public Sub UpdateStateByInternalResponse(Command As IOCPPCommand)
        Select Case Command.OCPPCommand
            Case IOCPPCommand.COMMANDS.START_TRANSACTION
                Dim StartTrans = CType(Command, CPStartTransaction)
                ' The event is stored before the range check, so an out-of-range connector id
                ' still leaves an event row.
                Dim Ev = Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, StartTrans.Request.ConnectorId)
                If StartTrans.Request.ConnectorId <= 0 OrElse StartTrans.Request.ConnectorId > Connectors.Count Then Exit Select
                Connectors(StartTrans.Request.ConnectorId - 1).TransactionId = StartTrans.Response.TransactionId
                Connectors(StartTrans.Request.ConnectorId - 1).ChargingFrom = StartTrans.Request.Timestamp
                Connectors(StartTrans.Request.ConnectorId - 1).ChargingEnd = StartTrans.Request.Timestamp
                Connectors(StartTrans.Request.ConnectorId - 1).SaveState(Ev)
                MyInstall.AddConnectorToBalancer(Connectors(StartTrans.Request.ConnectorId - 1), IsConnectedByOCPP)
        End Select
    End Sub


    ''' <summary>
    ''' Filters commands before AddChargePointTask sends them to the device. False means the command
    ''' was answered here and must not reach the device. Firmware updates and diagnostics are always
    ''' handled locally, and a GetConfiguration without keys for a bus point gets a fixed reply.
    ''' Everything else returns True, including GetConfiguration with keys and every Ans* response.
    ''' </summary>
    Public Function UpdateStateByExternalRequest(Command As IOCPPCommand) As Boolean
        Select Case Command.OCPPCommand
            Case IOCPPCommand.COMMANDS.GET_CONFIGURATION
                Dim GetConf = CType(Command, CPGetConfiguration)
                ' For a bus point, an empty key list is answered with one read-only entry,
                ' GetConfigurationMaxKeys = "1", without asking the device. The reply goes
                ' upstream and the device never sees the request.
                If Not IsConnectedByOCPP And (GetConf.Request.Key Is Nothing OrElse GetConf.Request.Key.Count = 0) Then
                    GetConf.Response.ConfigurationKey = New List(Of CPKeyValue) From {
                       New CPKeyValue With {
                          .Key = CPKeyValue.KEY_REQUESTED.GetConfigurationMaxKeys.ToString(),
                          .Value = "1",
                          .Readonly = True
                       }
                    }
                    AddOCPPServerResponseTask(GetConf)
                    Return False
                End If

            Case IOCPPCommand.COMMANDS.UPDATE_FIRMWARE
                Dim FWCmd = CType(Command, CPUpdateFirmware)
                ' Passes the location and retrieve date to LinuxManager and acknowledges with an
                ' empty response. No firmware status notification is sent from here.
                LinuxManager.SetFTPFromOCPP(FWCmd.Request.Location, FWCmd.Request.RetrieveDate)
                FWCmd.Response = New CPUpdateFirmware.UpdateFirmwareResponse
                AddOCPPServerResponseTask(FWCmd)
                Return False

            Case IOCPPCommand.COMMANDS.GET_DIAGNOSTICS
                Dim DiagnosticsCmd = CType(Command, CPGetDiagnostics)
                DiagnosticsCmd.Response = New CPGetDiagnostics.GetDiagnosticsResponse
                ' SendDiagnostics runs synchronously before the response is sent. The response
                ' goes upstream first, then the status notification: a non-empty file name yields
                ' Uploaded, and an empty one yields UploadFailed.
                DiagnosticsCmd.Response.FileName = LinuxManager.SendDiagnostics(DiagnosticsCmd.Request.Location)
                AddOCPPServerResponseTask(DiagnosticsCmd)
                If DiagnosticsCmd.Response.FileName <> "" Then
                    CmdDiagnosticsStatusNotification(CPDiagnosticsStatusNotification.DIAGNOSTICS_STATUS_CODES.Uploaded)
                Else
                    CmdDiagnosticsStatusNotification(CPDiagnosticsStatusNotification.DIAGNOSTICS_STATUS_CODES.UploadFailed)
                End If
                Return False

        End Select
        Return True
    End Function


    ''' <summary>
    ''' Queues one StatusNotification trigger per connector, each using that connector's own
    ''' ConnectorId. It runs after a socket is adopted and on the first ACTION_REQUEST poll after
    ''' the bus reconnects.
    ''' </summary>
    Public Function GetConnectorsState() As Boolean
        For Each Con In Connectors
            Log.Info($"Galroro is Requesting Status message to CP {Setup.BoxId}/{Con.Setup.ConnectorId}")
            CmdTriggerMessage(CPTriggerMessage.TriggerMessageRequest.TRIGGER_MESSAGES.StatusNotification, CType(Con.Setup.ConnectorId, Byte))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Also called directly from the STATUS_NOTIFICATION handler with a Connector as Sender. Any
    ''' other Sender type makes CType throw.
    ''' </summary>
    Private Sub OnConnectorRequestMeters(Sender As Object)
        Dim Con = CType(Sender, Connector)
        Log.Info($"Galroro is Requesting Status Meter Values to CP {Setup.BoxId}/{Con.Setup.ConnectorId}")
        CmdTriggerMessage(CPTriggerMessage.TriggerMessageRequest.TRIGGER_MESSAGES.MeterValues, CType(Con.Setup.ConnectorId, Byte))
    End Sub

    ''' <summary>
    ''' Set when the device acknowledges a BootNotification answer and cleared when the upstream
    ''' socket closes. While it is false, bus polls that carry no request call
    ''' ForceBootNotification.
    ''' </summary>
    Private IsBootRegistered As Boolean = False
    ''' <summary>
    ''' Asks the device for a BootNotification only while the upstream provider has a URI and is
    ''' connected. Otherwise it does nothing and returns False, so the next idle poll tries again.
    ''' </summary>
    Public Function ForceBootNotification() As Boolean
        If OCPPProvider IsNot Nothing AndAlso OCPPProvider.URI IsNot Nothing AndAlso OCPPProvider.IsConnected Then
            CmdTriggerMessage(CPTriggerMessage.TriggerMessageRequest.TRIGGER_MESSAGES.BootNotification)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The Process* methods share one shape. They first update local state from the device request,
    ''' then either forward it upstream when a server URI is configured or answer it locally with
    ''' the matching Ans* helper. UpdateStateByInternalRequest is an Async Sub, so its awaited work
    ''' may still be running when forwarding starts.
    ''' </summary>
    Public Function ProcessBootNotification(BootNotification As CPBoot) As Boolean
        UpdateStateByInternalRequest(BootNotification)

        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(BootNotification)
        Else
            AnsBoot(BootNotification)
        End If
        Return True
    End Function

    Public Function ProcessStatusNotification(StatusNotification As CPStatusNotification)
        UpdateStateByInternalRequest(StatusNotification)
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(StatusNotification)
        Else
            AnsStatusNotification(StatusNotification)
        End If
        Return True
    End Function

    Public Function ProcessAuthorizeNotification(Authorize As CPAuthorize) As Boolean
        UpdateStateByInternalRequest(Authorize)
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(Authorize)
        Else
            AnsAuthorize(Authorize)
        End If
        Return True
    End Function
    Public Function ProcessStartTransactionNotification(StartTransaction As CPStartTransaction) As Boolean
        UpdateStateByInternalRequest(StartTransaction)
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(StartTransaction)
        Else
            AnsStartTransaction(StartTransaction)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Local state is updated first. For a bus point, the request therefore already carries the
    ''' extra POWER_ACTIVE_EXPORT sample, added before the first Await, when it is forwarded or
    ''' answered.
    ''' </summary>
    Public Function ProcessMeterValuesNotification(MeterValues As CPMeterValues) As Boolean
        UpdateStateByInternalRequest(MeterValues)

        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(MeterValues)
        Else
            AnsMeterValues(MeterValues)
        End If
        Return True
    End Function

    Public Function ProcessStopTransactionNotification(StopTransaction As CPStopTransaction) As Boolean
        UpdateStateByInternalRequest(StopTransaction)
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(StopTransaction)
        Else
            AnsStopTransaction(StopTransaction)
        End If
        Return True
    End Function

    Public Function ProcessHeartbeatNotification(Heartbeat As CPHeartbeat) As Boolean
        UpdateStateByInternalRequest(Heartbeat)
        If IsConnectedToOcppServer Then
            AddOCPPServerRequestTask(Heartbeat)
        Else
            AnsHeartBeat(Heartbeat)

        End If
        Return True
    End Function

#Region "OCPP from Server Task Processor"

    ''' <summary>
    ''' Adopts a newly accepted socket for this point. Handlers on any previous client are removed
    ''' first, so its events stop reaching this object. The point is then marked CONNECTED,
    ''' connectors lose their disconnected flag, the upstream connection starts if configured, and
    ''' every connector's status is requested. ExtOCPPClient must not be Nothing.
    ''' </summary>
    Public Sub SetOCPPChannel(ExtOCPPClient As OCPPChargePointClient)   'Peticion directa....
        If OCPPChannel IsNot Nothing Then
            RemoveHandler OCPPChannel.OnOCPPChargePointRequestReceived, AddressOf OCPPChannel_OnOCPPChargePointRequestReceived
            RemoveHandler OCPPChannel.OnOCPPChargePointResponseReceived, AddressOf OCPPChannel_OnOCPPChargePointResponseReceived
            RemoveHandler OCPPChannel.OnOCPPChargePointSocketClosed, AddressOf OCPPChannel_OnOCPPChargePointSocketClosed
        End If
        OCPPChannel = ExtOCPPClient
        OCPPChannel.BoxId = Setup.BoxId
        OCPPChannel = ExtOCPPClient
        AddHandler OCPPChannel.OnOCPPChargePointRequestReceived, AddressOf OCPPChannel_OnOCPPChargePointRequestReceived
        AddHandler OCPPChannel.OnOCPPChargePointResponseReceived, AddressOf OCPPChannel_OnOCPPChargePointResponseReceived
        AddHandler OCPPChannel.OnOCPPChargePointSocketClosed, AddressOf OCPPChannel_OnOCPPChargePointSocketClosed
        BusConnectionState = BUS_CONNECTION_STATE.CONNECTED
        For Conn As Integer = 0 To Setup.ConnectorsNumber - 1
            Connectors(Conn).IsOCPPChargepointDisconnected = False
        Next
        OCPPProviderConnect()
        GetConnectorsState()
    End Sub

    ''' <summary>
    ''' Dispatches requests from a socket device to the Process* methods. Any other request type is
    ''' ignored and gets no answer.
    ''' </summary>
    Private Sub OCPPChannel_OnOCPPChargePointRequestReceived(Sender As Object, BoxId As String, OCPPObject As IOCPPCommand)
        Select Case OCPPObject.OCPPCommand
            Case IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
                ProcessBootNotification(CType(OCPPObject, CPBoot))
            Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                ProcessStatusNotification(CType(OCPPObject, CPStatusNotification))
            Case IOCPPCommand.COMMANDS.AUTHORIZE
                ProcessAuthorizeNotification(CType(OCPPObject, CPAuthorize))
            Case IOCPPCommand.COMMANDS.START_TRANSACTION
                ProcessStartTransactionNotification(CType(OCPPObject, CPStartTransaction))
            Case IOCPPCommand.COMMANDS.STOP_TRANSACTION
                ProcessStopTransactionNotification(CType(OCPPObject, CPStopTransaction))
            Case IOCPPCommand.COMMANDS.METER_VALUES
                ProcessMeterValuesNotification(CType(OCPPObject, CPMeterValues))
            Case IOCPPCommand.COMMANDS.HEARTBEAT
                ProcessHeartbeatNotification(CType(OCPPObject, CPHeartbeat))
        End Select

    End Sub

    ''' <summary>
    ''' Answers from a socket device go to UpdateStateByExternalResponse. There, tickets accepted by
    ''' TicketManager.IsGalroRoTicket stay local and all others are returned upstream.
    ''' </summary>
    Private Sub OCPPChannel_OnOCPPChargePointResponseReceived(Sender As Object, BoxId As String, OCPPObject As IOCPPCommand)
        UpdateStateByExternalResponse(OCPPObject)

    End Sub
#End Region

#Region "OCPP Provider"

    ''' <summary>
    ''' Returns True only when a connect was started. No URI, or an already open connection, gives
    ''' False. It does not wait for the socket to open, so callers wait with SpinUntil or
    ''' Task.Delay.
    ''' </summary>
    Public Function OCPPProviderConnect() As Boolean
        If Setup.ServerURI IsNot Nothing AndAlso Not String.IsNullOrEmpty(Setup.ServerURI) Then
            If Not OCPPProvider.IsConnected Then
                OCPPProvider.Connect(Setup.ServerURI)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Server requests go straight to AddChargePointTask, where UpdateStateByExternalRequest may
    ''' answer them without involving the device.
    ''' </summary>
    Private Sub OCPPProvider_OnRequestReceived(Sender As Object, OCPPObject As IOCPPCommand) Handles OCPPProvider.OnRequestReceived
        Log.Trace($"CP {Setup.BoxId} Receive an External Request {OCPPObject.OCPPCommand}")
        AddChargePointTask(OCPPObject)
    End Sub

    Private Sub OCPPProvider_OnErrorReceived(Sender As Object, Cause As String) Handles OCPPProvider.OnErrorReceived
        If Cause Is Nothing Then Cause = "Unknown"
        Log.Error($"CP {Setup.BoxId} Receive an External Error. Cause  {Cause}")

    End Sub
    ''' <summary>
    ''' A server response to a forwarded device request is passed down to the device with the same
    ''' ticket, for example the server's BootNotification answer. Firmware and diagnostics status
    ''' requests are built in this class rather than on the device, so their responses are only
    ''' removed from the task list.
    ''' </summary>
    Private Sub OCPPProvider_OnResponseReceived(Sender As Object, OCPPObject As IOCPPCommand) Handles OCPPProvider.OnResponseReceived
        Log.Trace($"CP {Setup.BoxId} Receive an Internal Response for command {OCPPObject.OCPPCommand}")
        If OCPPObject.OCPPCommand = IOCPPCommand.COMMANDS.FIRMWARE_STATUS Or OCPPObject.OCPPCommand = IOCPPCommand.COMMANDS.DIAGNOSTIC_STATUS Then
            RemoveOCPPServerTask(OCPPObject)
            Return
        End If

        AddChargePointTask(OCPPObject)
        RemoveOCPPServerTask(OCPPObject)

    End Sub

    Private Sub OCPPProvider_OnResponseSent(Sender As Object, OCPPObject As IOCPPCommand) Handles OCPPProvider.OnResponseSent
        Log.Trace($"CP {Setup.BoxId} has responsed to command {OCPPObject.OCPPCommand}")
        RemoveOCPPServerTask(OCPPObject)

    End Sub
    ''' <summary>
    ''' Whenever the watchdog fires while the device link is UNKNOWN or DISCONNECTED, any open
    ''' upstream connection is closed.
    ''' </summary>
    Private Sub OCPPProvider_OnCommunicationWatchdog() Handles OCPPProvider.OnCommunicationWatchdog
        If BusConnectionState <> BUS_CONNECTION_STATE.CONNECTED AndAlso OCPPProvider.IsConnected Then
            OCPPProvider.Close(False)
        End If
    End Sub

    ''' <summary>
    ''' Detaches from the closed client and clears OCPPChannel, so AddChargePointTask stops encoding
    ''' to it. It marks the point disconnected, flags each connector as disconnected with Unknown
    ''' status, and publishes each one. As an Async Sub, its publishes may finish after the event
    ''' raiser has returned.
    ''' </summary>
    Private Async Sub OCPPChannel_OnOCPPChargePointSocketClosed(Sender As OCPPChargePointClient)
        RemoveHandler OCPPChannel.OnOCPPChargePointRequestReceived, AddressOf OCPPChannel_OnOCPPChargePointRequestReceived
        RemoveHandler OCPPChannel.OnOCPPChargePointResponseReceived, AddressOf OCPPChannel_OnOCPPChargePointResponseReceived
        RemoveHandler OCPPChannel.OnOCPPChargePointSocketClosed, AddressOf OCPPChannel_OnOCPPChargePointSocketClosed
        OCPPChannel = Nothing
        BusConnectionState = BUS_CONNECTION_STATE.DISCONNECTED
        For Conn As Integer = 0 To Setup.ConnectorsNumber - 1
            Connectors(Conn).IsOCPPChargepointDisconnected = True
            Connectors(Conn).Status = ToolTypes.CURRENT_STATUS.Unknown
        Next
        For Each Connector In Connectors
            If RTNotifier IsNot Nothing Then
                Await RTNotifier.PublishConnectorsStatus(Connector, BusConnectionState, OCPPProvider)
            End If
        Next
    End Sub
    ''' <summary>
    ''' On close, both task lists and IsBootRegistered are reset. Once the provider reconnects, the
    ''' next idle bus poll therefore forces a fresh BootNotification. Open changes nothing, but
    ''' connector status is still republished.
    ''' </summary>
    Private Async Sub OCPPProvider_OnConnectionChanged(Sender As Object, State As WebSocket4Net.WebSocketState) Handles OCPPProvider.OnConnectionChanged
        'After Closing the EVENT can arrives anytime. Better to go.
        Select Case State
            Case WebSocketState.Open
            Case WebSocketState.Closed
                ChargePointTasks.Clear()
                OCPPServerTasks.Clear()
                IsBootRegistered = False
        End Select
        For Each Connector In Connectors
            If RTNotifier IsNot Nothing Then
                Await RTNotifier.PublishConnectorsStatus(Connector, BusConnectionState, OCPPProvider)
            End If
        Next

    End Sub


#End Region

    ''' <summary>
    ''' Mirrors device requests into connector state, the database, the balancer and RTNotifier
    ''' before they are forwarded or answered. As an Async Sub, code up to the first Await runs
    ''' inline and the rest later. The Process* callers neither wait for it nor see exceptions
    ''' raised after an Await.
    ''' </summary>
    Public Async Sub UpdateStateByInternalRequest(Command As IOCPPCommand)
        Select Case Command.OCPPCommand
            Case IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
                Dim Boot = CType(Command, CPBoot)
                ' The boot request's firmware version is stored and persisted. For VendorModel
                ' "SM34", connector 1's Toroidal flag follows whether that version contains
                ' "TOR#". That path reads Connectors(0) without a range check, so such a point
                ' needs at least one connector.
                Setup.FirmwareVersion = Boot.Request.FirmwareVersion
                Await Db.UpdatePointFirmwareVersion(Setup.BoxId, Setup.FirmwareVersion)
                If Setup.VendorModel = "SM34" Then
                    Connectors(0).Setup.Toroidal = Setup.FirmwareVersion.Contains("TOR#")
                    Await Db.UpdatePointToroidal(Setup.BoxId, Connectors(0).Setup.Toroidal)
                End If

            Case IOCPPCommand.COMMANDS.METER_VALUES
                Dim MetVal = CType(Command, CPMeterValues)
                Dim SetPoint As Boolean = False
                'Si la tension está desactivada en la Central, el smartMDM no la tomará. Este es el único punto donde se toman datos, el punto (0,0)
                If MetVal.Request.ConnectorId > 0 AndAlso MetVal.Request.ConnectorId <= Connectors.Count Then


                    ' A stored id that differs from the reported one means this object missed the
                    ' session start. If the connector holds no transaction (0), the database is
                    ' asked for it and its tag and times are restored. If that lookup fails, or
                    ' the connector held another id, the reported id is adopted, ChargingFrom
                    ' becomes the first sample's timestamp, and SetPoint forces a save.
                    If Connectors(MetVal.Request.ConnectorId - 1).TransactionId <> MetVal.Request.TransactionId Then
                        If Connectors(MetVal.Request.ConnectorId - 1).TransactionId = 0 Then
                            Dim Info = New DbStore().GetTransactionInfo(CUInt(MetVal.Request.TransactionId), Setup.BoxId)
                            If Info IsNot Nothing Then
                                Connectors(MetVal.Request.ConnectorId - 1).TransactionId = Info.TransactionId
                                Connectors(MetVal.Request.ConnectorId - 1).Tag = Info.Tag
                                ' From and To are parsed with the current culture; an unparsable
                                ' value throws and ends the handler here.
                                Connectors(MetVal.Request.ConnectorId - 1).ChargingFrom = DateTime.Parse(Info.From)
                                Connectors(MetVal.Request.ConnectorId - 1).ChargingEnd = DateTime.Parse(Info.To)
                            Else
                                Connectors(MetVal.Request.ConnectorId - 1).TransactionId = CInt(MetVal.Request.TransactionId)
                                Connectors(MetVal.Request.ConnectorId - 1).ChargingFrom = MetVal.Request.MeterValue(0).Timestamp
                                Connectors(MetVal.Request.ConnectorId - 1).ChargingEnd = Nothing
                                SetPoint = True
                            End If
                        Else
                            Connectors(MetVal.Request.ConnectorId - 1).TransactionId = CInt(MetVal.Request.TransactionId)
                            Connectors(MetVal.Request.ConnectorId - 1).ChargingFrom = MetVal.Request.MeterValue(0).Timestamp
                            Connectors(MetVal.Request.ConnectorId - 1).ChargingEnd = Nothing
                            SetPoint = True
                        End If

                    End If

                    ' Only the first MeterValue entry is read, and its timestamp advances
                    ' ChargingEnd on every message.
                    Connectors(MetVal.Request.ConnectorId - 1).ChargingEnd = MetVal.Request.MeterValue(0).Timestamp
                    ' At most the first three sampled values are read, so with five samples only
                    ' indices 0, 1 and 2 are used. Active power import sets ConsumedPower, the
                    ' energy register sets Energy and current import sets InstantPower. Energy and
                    ' current are parsed with the invariant culture and rounded by CInt, so
                    ' "1234.6" becomes 1235. Power is parsed with the current culture.
                    For SampledValueIndex As Integer = 0 To Math.Min(2, MetVal.Request.MeterValue(0).SampledValue.Count - 1)
                        Select Case CType(MetVal.Request.MeterValue(0).SampledValue(SampledValueIndex).Measurand, Byte?)
                            Case CType(CPSampledValue.MEASURANDS.POWER_ACTIVE_IMPORT, Byte)
                                Connectors(MetVal.Request.ConnectorId - 1).EnergyBucket.ConsumedPower = Single.Parse(MetVal.Request.MeterValue(0).SampledValue(SampledValueIndex).Value)
                            Case CType(CPSampledValue.MEASURANDS.ENERGY_ACTIVE_IMPORT_REGISTER, Byte)
                                Connectors(MetVal.Request.ConnectorId - 1).Energy = CInt(Double.Parse(MetVal.Request.MeterValue(0).SampledValue(SampledValueIndex).Value, Globalization.CultureInfo.InvariantCulture))
                            Case CType(CPSampledValue.MEASURANDS.CURRENT_IMPORT, Byte)
                                Connectors(MetVal.Request.ConnectorId - 1).InstantPower = CInt(Double.Parse(MetVal.Request.MeterValue(0).SampledValue(SampledValueIndex).Value, Globalization.CultureInfo.InvariantCulture))
                        End Select
                    Next
                    ' For bus points, an extra sample is appended to the same request object:
                    ' POWER_ACTIVE_EXPORT on the cable, in watts, holding EnergyBucket.PilotPower.
                    ' Because the request is changed in place, the forwarded or local answer
                    ' includes it.
                    If False = IsConnectedByOCPP Then
                        MetVal.Request.MeterValue(0).SampledValue.Add(New CPSampledValue)
                        Dim LastIndex = MetVal.Request.MeterValue(0).SampledValue.Count - 1
                        MetVal.Request.MeterValue(0).SampledValue(LastIndex).Measurand = CPSampledValue.MEASURANDS.POWER_ACTIVE_EXPORT
                        MetVal.Request.MeterValue(0).SampledValue(LastIndex).Value = Connectors(MetVal.Request.ConnectorId - 1).EnergyBucket.PilotPower.ToString()
                        MetVal.Request.MeterValue(0).SampledValue(LastIndex).Location = CPSampledValue.LOCATIONS.Cable
                        MetVal.Request.MeterValue(0).SampledValue(LastIndex).Unit = CPSampledValue.UNITS.W
                    End If

                    ' A non-zero reported transaction on a connector not flagged as charging is
                    ' logged as recovered after a reset, and the connector is added back to the
                    ' balancer.
                    If False = Connectors(MetVal.Request.ConnectorId - 1).IsCharging AndAlso MetVal.Request.TransactionId <> 0 Then
                        Log.Trace($"Connector {Setup.BoxId} / {Connectors(MetVal.Request.ConnectorId - 1).Setup.ConnectorId} Recovered (It was charging) on Galroro Reset ")
                        MyInstall.AddConnectorToBalancer(Connectors(MetVal.Request.ConnectorId - 1), IsConnectedByOCPP)
                    End If

                    Dim Ev As Events
                    ' The database is written only for a newly adopted transaction or when
                    ' MustPersistMeter is set. Otherwise meter samples update memory and
                    ' RTNotifier only.
                    If SetPoint OrElse Connectors(MetVal.Request.ConnectorId - 1).MustPersistMeter Then
                        Ev = Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, MetVal.Request.ConnectorId)
                        Connectors(MetVal.Request.ConnectorId - 1).SaveState(Ev)
                    End If

                    If RTNotifier IsNot Nothing Then
                        Await RTNotifier.PublishBalancers(Connectors(MetVal.Request.ConnectorId - 1))
                    End If
                    If RTNotifier IsNot Nothing Then
                        Await RTNotifier.PublishConnectorStatus(Connectors(MetVal.Request.ConnectorId - 1), Me.BusConnectionState, OCPPProvider)
                    End If

                End If



            ' An event row is written for every status message, even for connector 0 or an
            ' out-of-range id. A connector that was Unknown sets CeroLatched. State is saved only
            ' when the status or error code actually changes.
            Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                Dim StatNtf = CType(Command, CPStatusNotification)
                Dim Ev As Events = Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, StatNtf.Request.ConnectorId)
                Dim CeroLatched As Boolean
                If StatNtf.Request.ConnectorId > 0 AndAlso StatNtf.Request.ConnectorId <= Connectors.Count Then
                    If Connectors(StatNtf.Request.ConnectorId - 1).Status = ToolTypes.CURRENT_STATUS.Unknown Then
                        CeroLatched = True
                    End If
                    If Connectors(StatNtf.Request.ConnectorId - 1).Status <> CType(StatNtf.Request.Status, ToolTypes.CURRENT_STATUS) Or Connectors(StatNtf.Request.ConnectorId - 1).ErrorCode <> CType(StatNtf.Request.ErrorCode, ToolTypes.STATUS_ERROR_CODES) Then
                        Connectors(StatNtf.Request.ConnectorId - 1).Status = CType(StatNtf.Request.Status, ToolTypes.CURRENT_STATUS)
                        Connectors(StatNtf.Request.ConnectorId - 1).ErrorCode = CType(StatNtf.Request.ErrorCode, ToolTypes.STATUS_ERROR_CODES)
                        Connectors(StatNtf.Request.ConnectorId - 1).SaveState(Ev)
                    End If

                    If RTNotifier IsNot Nothing Then
                        Await RTNotifier.PublishConnectorsStatus(Connectors(StatNtf.Request.ConnectorId - 1), Me.BusConnectionState, OCPPProvider)
                    End If

                    ' A connector going from Unknown straight to Charging, as after a disconnect,
                    ' gets an immediate MeterValues trigger instead of waiting for its next
                    ' sample.
                    If CeroLatched AndAlso StatNtf.Request.Status = CPStatusNotification.StatusNotificationRequest.CURRENT_STATUS.Charging Then
                        OnConnectorRequestMeters(Connectors(StatNtf.Request.ConnectorId - 1))
                    End If

                    ' A connector still flagged as charging that reports Available is removed from
                    ' the balancer.
                    If Connectors(StatNtf.Request.ConnectorId - 1).IsCharging AndAlso StatNtf.Request.Status = CPStatusNotification.StatusNotificationRequest.CURRENT_STATUS.Available Then
                        MyInstall.RemoveConnectorFromBalancer(Connectors(StatNtf.Request.ConnectorId - 1), False)
                    End If

                End If

            Case IOCPPCommand.COMMANDS.START_TRANSACTION
                Dim StartTrans = CType(Command, CPStartTransaction)
                Log.Info($"CP {Setup.BoxId} Request START_TRANSACTION On Connector {StartTrans.Request.ConnectorId}")
                Dim Ev As Events = Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, StartTrans.Request.ConnectorId)

                ' For a valid connector, monitor data of the last transaction is deleted, and the
                ' new tag, start time and MeterStart (as Energy) are recorded. The transaction id
                ' is set later, in UpdateStateByInternalResponse, when the response reaches the
                ' device.
                If StartTrans.Request.ConnectorId > 0 AndAlso StartTrans.Request.ConnectorId <= Connectors.Count Then
                    Dim Mnt As New DbManteinance
                    Mnt.DeleteLastTransactionMonitorData(Setup.BoxId, StartTrans.Request.ConnectorId)
                    Connectors(StartTrans.Request.ConnectorId - 1).LastMeterRegister = Nothing
                    Connectors(StartTrans.Request.ConnectorId - 1).Tag = StartTrans.Request.IdTag
                    Connectors(StartTrans.Request.ConnectorId - 1).ChargingFrom = StartTrans.Request.Timestamp
                    Connectors(StartTrans.Request.ConnectorId - 1).Energy = StartTrans.Request.MeterStart
                End If

            Case IOCPPCommand.COMMANDS.STOP_TRANSACTION
                Dim StopTrans = CType(Command, CPStopTransaction)
                ' The request's ConnectorId is replaced by the connector stored for this
                ' transaction; an unknown transaction id stops here without an event. The
                ' connector is saved with end time, MeterStop and zero power, then leaves the
                ' balancer. Only after that is TransactionId reset to 0, so SaveState still sees
                ' the stopping transaction.
                Dim Transactions = Db.GetTransactionInfo(CUInt(StopTrans.Request.TransactionId), Setup.BoxId)
                If Transactions Is Nothing Then Exit Select
                StopTrans.Request.ConnectorId = CByte(Transactions.Connector)
                Dim Ev As Events = Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, StopTrans.Request.ConnectorId)
                If StopTrans.Request.ConnectorId <= 0 OrElse StopTrans.Request.ConnectorId > Connectors.Count Then Exit Select
                Connectors(StopTrans.Request.ConnectorId - 1).TransactionId = StopTrans.Request.TransactionId
                Connectors(StopTrans.Request.ConnectorId - 1).ChargingEnd = StopTrans.Request.Timestamp
                Connectors(StopTrans.Request.ConnectorId - 1).Energy = CInt(StopTrans.Request.MeterStop)
                Connectors(StopTrans.Request.ConnectorId - 1).Tag = StopTrans.Request.IdTag
                Connectors(StopTrans.Request.ConnectorId - 1).EnergyBucket.ConsumedPower = 0
                Connectors(StopTrans.Request.ConnectorId - 1).IsCharging = False
                Connectors(StopTrans.Request.ConnectorId - 1).SaveState(Ev)
                MyInstall.RemoveConnectorFromBalancer(Connectors(StopTrans.Request.ConnectorId - 1), IsConnectedByOCPP)
                Connectors(StopTrans.Request.ConnectorId - 1).TransactionId = 0
            Case IOCPPCommand.COMMANDS.AUTHORIZE
                Dim AuthorizeRequest = CType(Command, CPAuthorize)
                Log.Info($"CP {Setup.BoxId} Request Authorize with TagId {AuthorizeRequest.Request.IdTag}")
            Case Else
                ' Other commands, such as HEARTBEAT, are stored as events on connector 0 only when
                ' CPTunning.RegisterAllEvents is on.
                If CPTunning.RegisterAllEvents AndAlso Command.OCPPCommand <> IOCPPCommand.COMMANDS.UNKNOWN Then
                    Db.SetEvent(Setup.BoxId, Command.OCPPCommand.ToString, 0)
                End If
        End Select
    End Sub

#Region "Bus Command Processor"

    ''' <summary>
    ''' Entry point for every bus card. Any card refreshes LastCardFrom while the clock is valid.
    ''' Answer cards update the link state first, then dispatch on payload byte 0. Returns False for
    ''' a timeout or an exception, which is logged with the transaction and command bytes when
    ''' present, and True otherwise.
    ''' </summary>
    Public Async Function ProcessCard(Card As Card) As Task(Of Boolean) Implements ICardSubscriptor.ProcessCard
        Try
            If LinuxManager.DateTimeIsValid Then
                LastCardFrom = DateTime.Now
            End If

            If Card.Type = Card.CARD_TYPES.ANSWER Then
                Dim Answer = CType(Card, CardAnswer)
                ' The first timeout while not already DISCONNECTED switches the point to
                ' DISCONNECTED. Each connector leaves the balancer, becomes Unknown and is
                ' published, and one NO_RS485_CHARGE_POINT warning is raised. Later timeouts reach
                ' only the long-timeout check below.
                If Answer.IsTimeout Then
                    Log.Error($"Timeout Card received from {Setup.BoxId}")
                    If BusConnectionState <> BUS_CONNECTION_STATE.DISCONNECTED Then
                        Log.Error($"CP {Setup.BoxId} is Disconnected from RS485 BUS")
                        BusConnectionState = BUS_CONNECTION_STATE.DISCONNECTED
                        Dim Cons As Integer = Setup.ConnectorsNumber - 1
                        For cc As Integer = 0 To Cons
                            MyInstall.RemoveConnectorFromBalancer(Connectors(cc), IsConnectedByOCPP)
                            Connectors(cc).Status = ToolTypes.CURRENT_STATUS.Unknown
                            If RTNotifier IsNot Nothing Then
                                Await RTNotifier.PublishConnectorsStatus(Connectors(cc), BusConnectionState, OCPPProvider)
                            End If
                        Next
                        ErrorsManager.Add(Setup.BoxId, UserError.ERROR_CODES.NO_RS485_CHARGE_POINT, UserError.ERROR_LEVELS.Warning, Setup.Address.ToString)
                    End If
                    ' With the last good answer at 10:00 and timeouts since, the log fires on the
                    ' first timeout at or after 10:13. The window then restarts from that moment,
                    ' so the log repeats every 13 minutes at most.
                    If DisconnectedMinutesFrom.HasValue AndAlso DateDiff(DateInterval.Minute, DisconnectedMinutesFrom.Value, Date.Now) >= NO_CONNECTION_OR_INACTIVITY Then
                        Log.Error($"CP {Setup.BoxId} is in Timeout for a long time. Trying to reset it...")
                        DisconnectedMinutesFrom = DateTime.Now
                    End If

                    Return False
                Else
                    If LinuxManager.DateTimeIsValid Then
                        DisconnectedMinutesFrom = DateTime.Now
                    End If
                    ' The first good answer after UNKNOWN or DISCONNECTED publishes each
                    ' connector, clears the RS485 error and schedules a status refresh. If the
                    ' upstream link is down, it starts that link and waits 4 seconds before going
                    ' on with the card.
                    If BusConnectionState <> BUS_CONNECTION_STATE.CONNECTED Then
                        Log.Info($"CP {Setup.BoxId} is connected to RS485 BUS")
                        BusConnectionState = BUS_CONNECTION_STATE.CONNECTED
                        For cc As Integer = 0 To Setup.ConnectorsNumber - 1
                            If RTNotifier IsNot Nothing Then
                                Await RTNotifier.PublishConnectorsStatus(Connectors(cc), BusConnectionState, OCPPProvider)
                            End If
                        Next
                        ErrorsManager.Clear(Setup.BoxId, UserError.ERROR_CODES.NO_RS485_CHARGE_POINT)
                        RequestConnectorsState = True
                        If Not OCPPProvider.IsConnected AndAlso OCPPProviderConnect() Then
                            Await Task.Delay(4000)
                        End If
                    End If
                End If

                ' Skip marks an unknown transaction type, so that card does not clear BAD_EM_FLAG.
                Dim Skip As Boolean = False
                Select Case CType(Answer.Payload(0), TRANSACTION_TYPES)

                    Case TRANSACTION_TYPES.ACTION_REQUEST
                        ' When byte 1 is 1, byte 2 holds the command code and the whole payload
                        ' goes to the matching constructor to decode. Any other byte 1 value
                        ' forces a boot notification while the boot is unregistered.
                        If Answer.Payload(1) = 1 Then
                            Dim bIsRecognized As Boolean = True
                            Select Case CType(Answer.Payload(2), IOCPPCommand.COMMANDS)

                                Case IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
                                    ' A boot from the device discards every pending task in both
                                    ' directions. Model and vendor come from Setup, not from the
                                    ' card.
                                    ChargePointTasks.Clear()
                                    OCPPServerTasks.Clear()
                                    Dim Cmd As New CPBoot(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    Cmd.Request.ChargePointModel = Setup.VendorModel
                                    Cmd.Request.ChargePointVendor = Setup.VendorName
                                    ProcessBootNotification(Cmd)
                                    RequestConnectorsState = False
                                Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                                    Dim Cmd As New CPStatusNotification(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessStatusNotification(Cmd)
                                Case IOCPPCommand.COMMANDS.AUTHORIZE
                                    Dim Cmd As New CPAuthorize(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessAuthorizeNotification(Cmd)
                                Case IOCPPCommand.COMMANDS.START_TRANSACTION
                                    Dim Cmd As New CPStartTransaction(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessStartTransactionNotification(Cmd)
                                Case IOCPPCommand.COMMANDS.STOP_TRANSACTION
                                    Dim Cmd As New CPStopTransaction(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessStopTransactionNotification(Cmd)
                                Case IOCPPCommand.COMMANDS.METER_VALUES
                                    Dim Cmd As New CPMeterValues(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessMeterValuesNotification(Cmd)

                                Case IOCPPCommand.COMMANDS.HEARTBEAT
                                    Dim Cmd As New CPHeartbeat(Answer.Payload) With {.TicketId = TicketManager.GetTicket()}
                                    ProcessHeartbeatNotification(Cmd)
                                Case Else
                                    bIsRecognized = False
                                    Log.Warn($"CP {Setup.BoxId} generates UNKNOWN ACTION_REQUEST {Answer.Payload(2)}")
                            End Select
                            If bIsRecognized Then
                                Log.Trace($"CP {Setup.BoxId} generates ACTION_REQUEST {CType(Answer.Payload(2), IOCPPCommand.COMMANDS)}")
                            End If
                        Else
                            If Not IsBootRegistered Then
                                ForceBootNotification()
                            End If
                        End If

                        ' Runs after the request above, so a refresh scheduled on reconnect is
                        ' sent on the first ACTION_REQUEST card. A boot card clears the flag
                        ' before this check.
                        If RequestConnectorsState Then

                            RequestConnectorsState = False
                            GetConnectorsState()

                        End If
                    Case TRANSACTION_TYPES.ACTION_RESPONSE

                        ' Matches the acknowledgement to a pending command by TicketId. With byte
                        ' 1 equal to 1 the command leaves ChargePointTasks; any other value is
                        ' logged as a NACK and the command stays listed. An acknowledged
                        ' BootNotification answer marks the boot registered and sends the
                        ' configured meter sample interval.
                        Dim AnsCmd = ChargePointTasks.Where(Function(Cmd) Cmd.TicketId = Answer.TicketId).FirstOrDefault
                        If AnsCmd IsNot Nothing Then
                            If Answer.Payload(1) = 1 Then
                                If AnsCmd IsNot Nothing Then
                                    Log.Info($"CP {Setup.BoxId} confirms Answer to  {AnsCmd.OCPPCommand} with Ticket {AnsCmd.TicketId}")
                                    RemoveChargePointTask(AnsCmd)
                                Else
                                    Log.Warn($"CP {Setup.BoxId} confirms Answer to an unknown command Ticket {Answer.TicketId} (Not In task list)")
                                End If
                                If AnsCmd.OCPPCommand = IOCPPCommand.COMMANDS.BOOT_NOTIFICATION Then
                                    IsBootRegistered = True
                                    CmdChangeConfiguration(CPKeyValue.KEY_REQUESTED.MeterValueSampleInterval, CPTunning.MeterValueSampleInterval)
                                End If
                            Else
                                Log.Warn($"CP {Setup.BoxId} refuses Answer (NACK) To command {AnsCmd.OCPPCommand}")

                            End If
                        Else
                            Log.Warn($"CP {Setup.BoxId} Action Response Received without previous request")
                        End If

                    Case TRANSACTION_TYPES.EXTERNAL_ACTION
                        Dim AnsCmd As Object
                        Try
                            ' The device's answer is decoded into the pending command in place and
                            ' passed to UpdateStateByExternalResponse, which keeps it local or
                            ' returns it upstream by ticket. The command stays in
                            ' ChargePointTasks.
                            AnsCmd = ChargePointTasks.Where(Function(Cmd) Cmd.TicketId = Answer.TicketId).FirstOrDefault
                        Catch ex As System.Exception
                            AnsCmd = Nothing
                        End Try
                        If AnsCmd IsNot Nothing Then
                            AnsCmd.DecodeBin(Answer.Payload)
                            UpdateStateByExternalResponse(AnsCmd)
                            Log.Info($"CP {Setup.BoxId} confirms answer to {AnsCmd.OCPPCommand} with Ticket '{AnsCmd.TicketId}'")
                        End If
                    Case Else
                        Skip = True
                        If Not BadParameters Then
                            BadParameters = True
                            ErrorsManager.Add(Setup.BoxId, UserError.ERROR_CODES.BAD_EM_FLAG, UserError.ERROR_LEVELS.Warning, Setup.Address.ToString)
                        End If
                End Select

                ' Any card with a known transaction type clears a BAD_EM_FLAG raised earlier.
                If Not Skip And BadParameters Then
                    BadParameters = False
                    ErrorsManager.Clear(Setup.BoxId, UserError.ERROR_CODES.BAD_EM_FLAG)
                End If
            End If

            Return True
        Catch ex As Exception
            ' Payload bytes are read only when present, so a short card or a non-answer card logs
            ' '?' instead of throwing again.
            Dim Payload = If(TryCast(Card, CardAnswer)?.Payload, New List(Of Byte))
            Log.Error($"Error Processing Transaction: {If(Payload.Count > 0, CType(Payload(0), TRANSACTION_TYPES).ToString, "?")} Command: {If(Payload.Count > 2, CType(Payload(2), IOCPPCommand.COMMANDS).ToString, "?")}")
            Log.Error(ex.Message)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Routes an answer from the device by its ticket. Tickets for which
    ''' TicketManager.IsGalroRoTicket returns true stay local; all others are sent upstream as
    ''' responses. The only local handling is GetConfiguration on an "SM34" point.
    ''' </summary>
    Public Async Sub UpdateStateByExternalResponse(Command As IOCPPCommand)
        Select Case Command.OCPPCommand
            Case IOCPPCommand.COMMANDS.GET_CONFIGURATION
                If TicketManager.IsGalroRoTicket(Command.TicketId) Then
                    Dim GetConf = CType(Command, CPGetConfiguration)
                    ' Applies when the first returned key is SetupModel. The text before the first
                    ' ';' sets connector 1's Toroidal flag: "1:TOR" sets it, "1:MID" clears it,
                    ' and any other text leaves it unchanged. The database is written only when
                    ' the flag actually changes.
                    If Setup.VendorModel = "SM34" AndAlso GetConf.Response.ConfigurationKey IsNot Nothing AndAlso GetConf.Response.ConfigurationKey(0).Key = "SetupModel" Then
                        Dim Keys = GetConf.Response.ConfigurationKey(0).Value.Split(";")
                        Dim SetupStr As String = Keys(0)
                        If SetupStr = "1:TOR" And Not Connectors(0).Setup.Toroidal Then
                            Connectors(0).Setup.Toroidal = True
                            Await New DbStore().UpdatePointToroidal(Setup.BoxId, Connectors(0).Setup.Toroidal)
                        ElseIf SetupStr = "1:MID" And Connectors(0).Setup.Toroidal Then
                            Connectors(0).Setup.Toroidal = False
                            Await New DbStore().UpdatePointToroidal(Setup.BoxId, Connectors(0).Setup.Toroidal)
                        End If
                    End If
                Else
                    AddOCPPServerResponseTask(Command)
                End If

            Case Else
                If Not TicketManager.IsGalroRoTicket(Command.TicketId) Then
                    AddOCPPServerResponseTask(Command)
                End If
        End Select
    End Sub

End Class
