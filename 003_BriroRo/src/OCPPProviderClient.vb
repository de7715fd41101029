' Keeps one WebSocket session to an OCPP central system, writes outgoing calls as OCPP JSON arrays
' and turns incoming frames into command objects that it raises as events. Connect builds Channel,
' and Channel's Opened, Closed, Error and MessageReceived handlers keep IsConnected and the error
' registry current and feed each text frame to Decode. EncodeRequest puts the command into
' Transactions before sending, so that Decode can find the reply by TicketId, fill its Response
' and then remove it. EncodeResponse answers a call received through OnRequestReceived. After a
' close, while CanReconnect is set, Channel_Closed waits and then reopens the same Channel through
' Reconnect, and each clock minute is passed on as OnCommunicationWatchdog.
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Security.Authentication
Imports System.Threading
Imports COMMANDS = BriroRo.IOCPPCommand.COMMANDS
Imports Newtonsoft.Json
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports WebSocketState = WebSocket4Net.WebSocketState

Public Class OCPPProviderClient
    Inherits OCPPClientBase

#Region "Events"

#Region "OCPP Processing"
    ''' <summary>
    ''' Decode raises this for each request frame whose action it knows. EncodeResponse sends the
    ''' object's Response under the object's TicketId, so answering with the same object answers the
    ''' right call.
    ''' </summary>
    Public Event OnRequestReceived(Sender As Object, OCPPObject As IOCPPCommand)

    ''' <summary>
    ''' Raised after Decode has stored the deserialized Response on the pending command and before
    ''' that command leaves Transactions.
    ''' </summary>
    Public Event OnResponseReceived(Sender As Object, OCPPObject As IOCPPCommand)

    ''' <summary>
    ''' Cause is the raw text from the frame's first "{" to its end. It is not parsed, and it is not
    ''' matched to a pending command.
    ''' </summary>
    Public Event OnErrorReceived(Sender As Object, Cause As String)

    ''' <summary>
    ''' Raised once Channel.Send has returned, while the object is still in Transactions.
    ''' </summary>
    Public Event OnResponseSent(Sender As Object, OCPPObject As IOCPPCommand)

#End Region

#Region "Server Communication State"
    ''' <summary>
    ''' Channel_Opened and Channel_Closed raise this with Channel.State as read at that moment.
    ''' Channel_Error changes IsConnected without raising it.
    ''' </summary>
    Public Event OnConnectionChanged(Sender As Object, State As WebSocket4Net.WebSocketState)


#End Region

#Region "WatchDog"

    ''' <summary>
    ''' Raised on every Clock minute tick, whether or not the channel is connected.
    ''' </summary>
    Public Event OnCommunicationWatchdog()

#End Region

#End Region

    ''' <summary>
    ''' The values are the numbers written as the first element of each frame. Decode compares the
    ''' parsed first element against them.
    ''' </summary>
    Enum MESSAGE_TYPES
        REQUEST = 2
        RESPONSE = 3
        RESPONSE_ERROR = 4
    End Enum

#Region "Constructors"
    ''' <summary>
    '''     Provider Client Constructor
    ''' </summary>

    Public Sub New()
        MyBase.New()
        ' The handler is attached once for each instance and is not removed in this class, so the
        ' watchdog keeps firing after Close.
        AddHandler Clock.OnMinuteElapsed, AddressOf OnClockMinuteElapsed


    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Because this is WithEvents, assigning a new WebSocket in Connect moves every Handles handler
    ''' below onto the new instance and off the old one.
    ''' </summary>
    Private WithEvents Channel As WebSocket4Net.WebSocket

    ''' <summary>
    ''' Set by Connect and Reconnect. Channel_Closed reads it to reopen the session and to log.
    ''' </summary>
    Public Property URI As String
    ''' <summary>
    ''' Only Channel_Opened sets this to True; Channel_Error and Channel_Closed clear it. Close
    ''' calls Channel.Close only while it is True.
    ''' </summary>
    Public Property IsConnected As Boolean

    ''' <summary>
    ''' Holds active Transactions in progress. Commands are Stored here until response is Received or timeout occurs
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Transactions As New List(Of IOCPPCommand)

    Public Property Owner As String

    ''' <summary>
    ''' Connect sets it to True and Close sets it to its argument. Channel_Closed checks it both
    ''' before and after its delay.
    ''' </summary>
    Public Property CanReconnect As Boolean = True

    ''' <summary>
    ''' Channel is assigned only in Connect, so this property needs Connect to have run first.
    ''' </summary>
    Public ReadOnly Property WebSocketStatus As WebSocket4Net.WebSocketState
        Get
            Return Channel.State
        End Get
    End Property

#End Region

#Region "Methods"

#Region "ExternalCalls"

    ''' <summary>
    ''' Returns True as soon as Open has been called, not once the session is up. The connection is
    ''' reported later through Opened, Error or Closed. Each call builds a new WebSocket that
    ''' requests the "ocpp1.6" subprotocol under RFC 6455.
    ''' </summary>
    Public Function Connect(URI As String) As Boolean
        Try
            Me.URI = URI
            'Open a new session to central System via web socket.Use specification defined in configuration
            Channel = New WebSocket4Net.WebSocket(URI, "ocpp1.6", WebSocketVersion.Rfc6455)
            Channel.Proxy = New DirectConnector
            ' The library sends pings on its own at an interval of 5 so that an idle session is
            ' kept alive. Reconnect sets the same values again.
            Channel.EnableAutoSendPing = True
            Channel.AutoSendPingInterval = 5
            ' Re-enabling reconnects here means an earlier Close(False) does not block
            ' reconnecting this new session.
            CanReconnect = True
            ' Open does not wait for the connection. If it throws, the failure is logged and False
            ' is returned.
            Channel.Open()
            Return True
        Catch ex As Exception
            Log.Error($"Error on connect to {URI}")
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag is stored before Channel.Close so that Channel_Closed sees it when it runs. If the
    ''' channel is not yet connected, nothing is closed. The method returns True in every case.
    ''' </summary>
    Public Function Close(CanReconnect As Boolean) As Boolean
        Me.CanReconnect = CanReconnect
        If IsConnected Then Channel.Close()
        Return True
    End Function

    ''' <summary>
    ''' Reuses the existing Channel instead of building a new one, and opens it only when its state
    ''' is Closed. In any other state, such as Connecting, it does nothing and still returns True.
    ''' Channel keeps the address it was built with; Channel_Closed passes the current URI, so the
    ''' two agree.
    ''' </summary>
    Private Function Reconnect(URI As String) As Boolean
        Try
            Me.URI = URI
            Channel.EnableAutoSendPing = True
            Channel.AutoSendPingInterval = 5
            If Channel.State = WebSocketState.Closed Then Channel.Open()
            Return True
        Catch ex As Exception
            Log.Error($"Error on reconnect to {URI}")
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the TCP connection of Channel (and of its reopens). The library's own connect ignores a
    ''' connect that completes at once, as one to a central system on this machine can: Channel then
    ''' never sends its handshake and stays Connecting. This reports every outcome, and on another
    ''' thread, as the library counts a connect as started only once Connect has returned.
    ''' </summary>
    Private Class DirectConnector
        Implements IProxyConnector

        Public Event Completed As EventHandler(Of ProxyEventArgs) Implements IProxyConnector.Completed

        ''' <summary>
        ''' An IPEndPoint gets a socket of its own address family. Any other endpoint, such as a
        ''' host name, gets the constructor without an address family, so ConnectAsync can resolve
        ''' the name itself.
        ''' </summary>
        Public Sub Connect(RemoteEndPoint As Net.EndPoint) Implements IProxyConnector.Connect
            Dim Socket = If(TypeOf RemoteEndPoint Is Net.IPEndPoint,
                            New Net.Sockets.Socket(RemoteEndPoint.AddressFamily, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp),
                            New Net.Sockets.Socket(Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp))
            ' The task is not awaited. Every exception is caught inside it and turned into a
            ' Completed event carrying the error.
            Task.Run(Async Function()
                         Try
                             Await Socket.ConnectAsync(RemoteEndPoint)
                             RaiseEvent Completed(Me, New ProxyEventArgs(Socket))
                         Catch ex As Exception
                             ' On failure the socket is disposed before the error is reported, so
                             ' the library receives only the exception and no socket.
                             Socket.Dispose()
                             RaiseEvent Completed(Me, New ProxyEventArgs(ex))
                         End Try
                     End Function)
        End Sub
    End Class

#End Region

#Region "OCPP Security and Authorization"

    ''' <summary>
    ''' The cast in each Case must match the object's OCPPCommand. A command not listed leaves
    ''' Message empty, and the frame is sent with no payload. The command is added to Transactions
    ''' before sending so that a fast reply can already find it.
    ''' </summary>
    Public Function EncodeRequest(OCPPObject As IOCPPCommand) As String
        Dim Message = ""
        Transactions.Add(OCPPObject)
        Select Case OCPPObject.OCPPCommand
            Case COMMANDS.AUTHORIZE
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPAuthorize).Request)
            Case COMMANDS.BOOT_NOTIFICATION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPBoot).Request)
            Case COMMANDS.HEARTBEAT
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPHeartbeat).Request)
            Case COMMANDS.START_TRANSACTION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPStartTransaction).Request)
            Case COMMANDS.STOP_TRANSACTION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPStopTransaction).Request)
                ' Only the StopTransaction and MeterValues payloads pass through
                ' ToolTypes.Translate after serialization.
                Message = ToolTypes.Translate(Message)
            Case COMMANDS.STATUS_NOTIFICATION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPStatusNotification).Request)
            Case COMMANDS.METER_VALUES
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPMeterValues).Request)
                Message = ToolTypes.Translate(Message)
            Case COMMANDS.FIRMWARE_STATUS
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPFirmwareStatusNotification).Request)
            Case COMMANDS.DIAGNOSTIC_STATUS
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPDiagnosticsStatusNotification).Request)
        End Select
        Log.Info($"Encoding Request {OCPPObject.OCPPCommand} to {URI}")

        ' Produces [2,"TicketId","Action",Payload]. For example, with TicketId 17 and payload {}
        ' the frame is [2,"17","<name>",{}], where <name> is the EncodedCommands entry at the
        ' command's enum value. Decode maps names back through IndexOf on the same list, so the
        ' list order must match COMMANDS. TicketId is inserted unescaped, and Decode splits on
        ' commas, so it must contain neither quotes nor commas.
        Dim EncodedCommand As String = $"[{CInt(MESSAGE_TYPES.REQUEST)},""{OCPPObject.TicketId}"",""{EncodedCommands(OCPPObject.OCPPCommand)}"",{Message}]"
        Log.Info($"Sending OCPP: {EncodedCommand} to Server")
        Channel.Send(EncodedCommand)
        Log.Info("OCPP Command Sent")
        Return True
    End Function

    ''' <summary>
    ''' Serializes the Response that the request handler filled in. The object is in Transactions
    ''' only for the duration of the send. If Send throws, the object stays there and OnResponseSent
    ''' is not raised.
    ''' </summary>
    Public Function EncodeResponse(OCPPObject As IOCPPCommand) As String
        Dim Message = ""
        Transactions.Add(OCPPObject)
        Select Case OCPPObject.OCPPCommand
            Case COMMANDS.CANCEL_RESERVATION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPCancelReservation).Response)
            Case COMMANDS.CHANGE_AVAILABILITY
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPChangeAvailability).Response)
            Case COMMANDS.CHANGE_CONFIG
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPChangeConfiguration).Response)
            Case COMMANDS.REMOTE_START
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPRemoteStart).Response)
            Case COMMANDS.REMOTE_STOP
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPRemoteStop).Response)
            Case COMMANDS.RESERVE_NOW
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPReserveNow).Response)
            Case COMMANDS.RESET
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPReset).Response)
            Case COMMANDS.TRIGGER_MESSAGE
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPTriggerMessage).Response)
            Case COMMANDS.UNLOCK
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPUnlock).Response)
            Case COMMANDS.SET_CHARGING_PROFILE
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPSetChargingProfile).Response)
            Case COMMANDS.CLEAR_CHARGING_PROFILE
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPClearChargingProfile).Response)
            Case COMMANDS.SEND_LOCAL_LIST
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPSendLocalList).Response)
            Case COMMANDS.GET_LOCAL_LIST_VERSION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPGetLocalListVersion).Response)
            Case COMMANDS.GET_CONFIGURATION
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPGetConfiguration).Response)
            Case COMMANDS.UPDATE_FIRMWARE
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPUpdateFirmware).Response)
            Case COMMANDS.GET_DIAGNOSTICS
                Message = JsonConvert.SerializeObject(CType(OCPPObject, CPGetDiagnostics).Response)
        End Select

        Log.Info($"Encoding Response {OCPPObject.OCPPCommand} to {URI}")

        ' A result frame has no action name, for example [3,"17",{"status":"Accepted"}].
        Dim EncodedCommand As String = $"[{CInt(MESSAGE_TYPES.RESPONSE)},""{OCPPObject.TicketId}"",{Message}]"
        Log.Info($"Sending OCPP: {EncodedCommand} to Server")
        Channel.Send(EncodedCommand)
        Log.Info("OCPP Command Sent")
        RaiseEvent OnResponseSent(Me, OCPPObject)
        Transactions.Remove(OCPPObject)
        Return True
    End Function

    ''' <summary>
    ''' Parses one text frame and dispatches it by message type. It returns False only for an
    ''' unknown type number. Malformed frames throw, and Channel_MessageReceived catches and logs
    ''' the exception.
    ''' </summary>
    Public Function Decode(Message As String) As Boolean

        'Remove new line if any
        Message = Message.Replace(vbNewLine, "")
        'Remove spaces outside of quotes
        Dim NewS = ""
        Dim IsInside As Boolean = False
        For i = 0 To Message.Length - 1
            ' Each double quote toggles IsInside, so spaces between quotes are kept and all others
            ' are dropped. For example, [2, "a b", {}] becomes [2,"a b",{}].
            If Message.Substring(i, 1) = ControlChars.Quote Then IsInside = Not IsInside
            If Not IsInside Then
                If Not Message.Substring(i, 1) = " " Then

                    NewS &= Message.Substring(i, 1)
                End If
            Else
                NewS &= Message.Substring(i, 1)
            End If
        Next
        Log.Info($"JSONL: {NewS}")
        Message = NewS
        ' Drops the outer brackets, so [3,"17",{}] becomes 3,"17",{}.
        Message = Message.Substring(1, Message.Length - 2)

        ' The payload is everything from the first "{" to the end. In an error frame this is the
        ' last object, which is passed on as Cause. A frame without "{" makes Substring throw.
        Dim JSON As String = Message.Substring(Message.IndexOf("{"))
        ' Splits on every comma, including those inside the payload, so only elements 0 to 2 are
        ' used. For 3,"17",{"a":1} the parts are 3, "17" and {"a":1}. In a response, element 2 is
        ' the start of the payload and is never read.
        Dim MessageArray = Message.Split(","c)
        MessageArray(1) = MessageArray(1).Replace("""", "")
        MessageArray(2) = MessageArray(2).Replace("""", "")

        ' CInt throws on a non-numeric first element.
        Select Case CInt(MessageArray(0))
            Case MESSAGE_TYPES.REQUEST
                ' The action name becomes a command by its position in EncodedCommands. An unknown
                ' name gives -1, no Case matches, nothing is raised, and Decode still returns
                ' True.
                Select Case CType(EncodedCommands.IndexOf(MessageArray(2)), COMMANDS)
                    Case COMMANDS.CANCEL_RESERVATION
                        Dim Request = JsonConvert.DeserializeObject(Of CPCancelReservation.CancelReservationRequest)(JSON)
                        Dim OCPPObject = New CPCancelReservation
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.CHANGE_AVAILABILITY
                        Dim Request = JsonConvert.DeserializeObject(Of CPChangeAvailability.ChangeAvailabilityRequest)(JSON)
                        Dim OCPPObject = New CPChangeAvailability
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.GET_CONFIGURATION
                        Dim Request = JsonConvert.DeserializeObject(Of CPGetConfiguration.GetConfigurationRequest)(JSON)
                        Dim OCPPObject = New CPGetConfiguration
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.CHANGE_CONFIG
                        Dim Request = JsonConvert.DeserializeObject(Of CPChangeConfiguration.ChangeConfigurationRequest)(JSON)
                        Dim OCPPObject = New CPChangeConfiguration
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.REMOTE_START
                        Dim Request = JsonConvert.DeserializeObject(Of CPRemoteStart.RemoteStartRequest)(JSON)
                        Dim OCPPObject = New CPRemoteStart
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)

                    Case COMMANDS.REMOTE_STOP
                        Dim Request = JsonConvert.DeserializeObject(Of CPRemoteStop.RemoteStopRequest)(JSON)
                        Dim OCPPObject = New CPRemoteStop
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)

                    Case COMMANDS.RESERVE_NOW
                        Dim Request = JsonConvert.DeserializeObject(Of CPReserveNow.ReserveNowRequest)(JSON)
                        Dim OCPPObject = New CPReserveNow
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)

                    Case COMMANDS.RESET
                        Dim Request = JsonConvert.DeserializeObject(Of CPReset.ResetRequest)(JSON)
                        Dim OCPPObject = New CPReset
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.TRIGGER_MESSAGE
                        Dim Request = JsonConvert.DeserializeObject(Of CPTriggerMessage.TriggerMessageRequest)(JSON)
                        Dim OCPPObject = New CPTriggerMessage
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.UNLOCK
                        Dim Request = JsonConvert.DeserializeObject(Of CPUnlock.UnlockRequest)(JSON)
                        Dim OCPPObject = New CPUnlock
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)

                    Case COMMANDS.SET_CHARGING_PROFILE
                        Dim Request = JsonConvert.DeserializeObject(Of CPSetChargingProfile.SetChargingProfileRequest)(JSON)
                        Dim OCPPObject = New CPSetChargingProfile
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.CLEAR_CHARGING_PROFILE
                        Dim Request = JsonConvert.DeserializeObject(Of CPClearChargingProfile.ClearChargingProfileRequest)(JSON)
                        Dim OCPPObject = New CPClearChargingProfile
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.SEND_LOCAL_LIST
                        Dim Request = JsonConvert.DeserializeObject(Of CPSendLocalList.SendLocalListRequest)(JSON)
                        Dim OCPPObject = New CPSendLocalList
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.GET_LOCAL_LIST_VERSION
                        ' This request carries no fields, so an empty request object is created
                        ' instead of deserializing the payload.
                        Dim Request = New CPGetLocalListVersion.GetLocalListVersionRequest
                        Dim OCPPObject = New CPGetLocalListVersion
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.UPDATE_FIRMWARE
                        Dim Request = JsonConvert.DeserializeObject(Of CPUpdateFirmware.UpdateFirmwareRequest)(JSON)
                        Dim OCPPObject = New CPUpdateFirmware
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                    Case COMMANDS.GET_DIAGNOSTICS
                        Dim Request = JsonConvert.DeserializeObject(Of CPGetDiagnostics.GetDiagnosticsRequest)(JSON)
                        Dim OCPPObject = New CPGetDiagnostics
                        OCPPObject.TicketId = MessageArray(1)
                        OCPPObject.Request = Request
                        RaiseEvent OnRequestReceived(Me, OCPPObject)
                End Select

            Case MESSAGE_TYPES.RESPONSE
                ' The reply is matched by TicketId alone. A reply with no pending command is
                ' ignored, and Decode still returns True.
                Dim OCPPObject = Transactions.Where(Function(c) c.TicketId = MessageArray(1)).FirstOrDefault
                If OCPPObject IsNot Nothing Then
                    Select Case OCPPObject.OCPPCommand
                        Case COMMANDS.AUTHORIZE
                            Dim Response = JsonConvert.DeserializeObject(Of CPAuthorize.AuthorizeResponse)(JSON)
                            CType(OCPPObject, CPAuthorize).Response = Response
                        Case COMMANDS.BOOT_NOTIFICATION
                            Dim Response = JsonConvert.DeserializeObject(Of CPBoot.BootResponse)(JSON)
                            CType(OCPPObject, CPBoot).Response = Response
                        Case COMMANDS.HEARTBEAT
                            Dim Response = JsonConvert.DeserializeObject(Of CPHeartbeat.HeartbeatResponse)(JSON)
                            CType(OCPPObject, CPHeartbeat).Response = Response
                        Case COMMANDS.START_TRANSACTION
                            Dim Response = JsonConvert.DeserializeObject(Of CPStartTransaction.StartTransactionResponse)(JSON)
                            CType(OCPPObject, CPStartTransaction).Response = Response
                        Case COMMANDS.STOP_TRANSACTION
                            Dim Response = JsonConvert.DeserializeObject(Of CPStopTransaction.StopTransactionResponse)(JSON)
                            CType(OCPPObject, CPStopTransaction).Response = Response
                        Case COMMANDS.STATUS_NOTIFICATION
                            Dim Response = JsonConvert.DeserializeObject(Of CPStatusNotification.StatusNotificationResponse)(JSON)
                            CType(OCPPObject, CPStatusNotification).Response = Response
                        Case COMMANDS.METER_VALUES
                            Dim Response = JsonConvert.DeserializeObject(Of CPMeterValues.MeterValuesResponse)(JSON)
                            CType(OCPPObject, CPMeterValues).Response = Response
                        Case COMMANDS.FIRMWARE_STATUS
                            Dim Response = JsonConvert.DeserializeObject(Of CPFirmwareStatusNotification.FirmwareStatusNotificationResponse)(JSON)
                            CType(OCPPObject, CPFirmwareStatusNotification).Response = Response
                        Case COMMANDS.DIAGNOSTIC_STATUS
                            Dim Response = JsonConvert.DeserializeObject(Of CPDiagnosticsStatusNotification.DiagnosticsStatusNotificationResponse)(JSON)
                            CType(OCPPObject, CPDiagnosticsStatusNotification).Response = Response
                    End Select
                    ' Handlers run synchronously inside Decode and still find the command in
                    ' Transactions. It is removed only after every handler has returned.
                    RaiseEvent OnResponseReceived(Me, OCPPObject)
                    Transactions.Remove(OCPPObject)

                End If
            Case MESSAGE_TYPES.RESPONSE_ERROR
                ' An error frame leaves the command it answers in Transactions, because the ticket
                ' in element 1 is not looked up.
                RaiseEvent OnErrorReceived(Me, JSON)
            Case Else
                Return False
        End Select
        Return True
    End Function

#End Region

#End Region

#Region "Web Socket"

    ''' <summary>
    ''' Binary frames are only logged. Text frames reach Decode through Channel_MessageReceived.
    ''' </summary>
    Private Sub Channel_DataReceived(sender As Object, e As DataReceivedEventArgs) Handles Channel.DataReceived

        Log.Info("Websocket Channel Data Received")


    End Sub

    ''' <summary>
    ''' Only marks the session as down. Neither OnConnectionChanged nor a reconnect is triggered
    ''' here; both come from Channel_Closed.
    ''' </summary>
    Private Sub Channel_Error(sender As Object, e As ErrorEventArgs) Handles Channel.Error

        Log.Error($"CP {Owner}: Channel Error Provider {URI}. Cause: {e.Exception}")
        IsConnected = False
    End Sub

    ''' <summary>
    ''' Any exception from Decode, including one thrown by an event handler it raised, is logged
    ''' here and not passed back to the socket library.
    ''' </summary>
    Private Sub Channel_MessageReceived(sender As Object, e As MessageReceivedEventArgs) Handles Channel.MessageReceived
        Log.Info($"Websocket Provider: New message received '{e.Message}'")
        Try
            Decode(e.Message)

        Catch ex As Exception
            Log.Error($"Error on decoding external message. Message was {e.Message}")
            Log.Error(ex)
        End Try
    End Sub

    Private Sub Channel_Opened(sender As Object, e As EventArgs) Handles Channel.Opened
        Log.Warn($"CP {Owner}: Connected to {URI}")
        IsConnected = True
        ' Clears the communication error that Channel_Closed registered for this Owner.
        ErrorsManager.Clear(Owner, UserError.ERROR_CODES.NO_OCPPSEVER_COMMUNICATION)
        RaiseEvent OnConnectionChanged(Me, Channel.State)
    End Sub

#End Region

    Private Sub OnClockMinuteElapsed()
        RaiseEvent OnCommunicationWatchdog()
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so the library's Closed callback returns at the Await.
    ''' OnConnectionChanged is raised before the error is registered.
    ''' </summary>
    Private Async Sub Channel_Closed(sender As Object, e As EventArgs) Handles Channel.Closed
        Log.Error($"{Owner} Closed From Remote {URI}")
        IsConnected = False
        RaiseEvent OnConnectionChanged(Me, Channel.State)
        ErrorsManager.Add(Owner, UserError.ERROR_CODES.NO_OCPPSEVER_COMMUNICATION, UserError.ERROR_LEVELS.ERROR, URI)

        If CanReconnect Then

            ' Waits 10 seconds, that is 10000 ms, before reopening, unless Close(False) came
            ' meanwhile.
            Await Task.Delay(10000)
            ' A True result means only that Open was called again. Channel_Opened later reports
            ' the recovered session and clears the error. A failed Reconnect has already been
            ' logged inside Reconnect.
            If CanReconnect AndAlso Reconnect(URI) Then

                Log.Info($"Websocket Channel recovered to {URI}")

            End If

        End If

    End Sub


End Class
