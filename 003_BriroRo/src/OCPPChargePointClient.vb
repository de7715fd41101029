''' <summary>
''' Carries OCPP JSON frames over one WebSocket to a single charge point. It turns incoming text
''' into typed command objects, and typed command objects into outgoing frames. Receive reads whole
''' messages in a loop and hands each one to Decode. For frames the charge point starts, Decode
''' raises a request event. For replies, it finds the pending command in Transactions by ticket id,
''' attaches the deserialized response and raises a response event. Encode sends a command either as
''' an answer (EncodeResponse) or as a new request (EncodeRequest), which records it in Transactions
''' before Send writes it.
''' </summary>
Public Class OCPPChargePointClient
    Inherits OCPPClientBase
    ''' <summary>
    ''' Raised after Decode has run, with the raw message text, so typed handlers see each message
    ''' first.
    ''' </summary>
    Public Event OnExternalOCPPCommandReceived(Sender As OCPPChargePointClient, Command As String)
    ''' <summary>
    ''' Raised once when the Receive loop ends, whatever the cause, including after Close.
    ''' </summary>
    Public Event OnOCPPChargePointSocketClosed(Sender As OCPPChargePointClient)
    ''' <summary>
    ''' Carries a new command object built from a request frame; its TicketId must be kept so
    ''' EncodeResponse can answer with the same id.
    ''' </summary>
    Public Event OnOCPPChargePointRequestReceived(Sender As Object, BoxId As String, OCPPObject As IOCPPCommand)
    ''' <summary>
    ''' Raised with the pending command after its Response has been filled in, just before it leaves
    ''' Transactions.
    ''' </summary>
    Public Event OnOCPPChargePointResponseReceived(Sender As Object, BoxId As String, OCPPObject As IOCPPCommand)
    Public Event OnErrorReceived(Sender As Object, Cause As String)
    ''' <summary>
    ''' Used here only in log lines and event arguments; it is not set inside this class.
    ''' </summary>
    Public Property BoxId As String
    ''' <summary>
    ''' Shared by Send, Receive and Close.
    ''' </summary>
    Private Property Socket As Net.WebSockets.WebSocket
    ''' <summary>
    ''' Set only by Close; Receive checks it so a message completing after Close is not decoded.
    ''' </summary>
    Private Property Aborting As Boolean = False
    ''' <summary>
    ''' Holds commands sent by EncodeRequest that still await a reply; Decode matches replies by
    ''' TicketId and removes each matched entry.
    ''' </summary>
    Public Property Transactions As List(Of IOCPPCommand) = New List(Of IOCPPCommand)

    ''' <summary>
    ''' The socket is expected to be open already; reading does not begin until the caller starts
    ''' Receive.
    ''' </summary>
    Public Sub New(ws As Net.WebSockets.WebSocket)
        Socket = ws
    End Sub
    ''' <summary>
    ''' Aborting is set before Abort so that Receive drops anything still arriving. Any error from
    ''' Abort is ignored, and the warning is logged either way.
    ''' </summary>
    Public Sub Close()
        Try
            Aborting = True
            Socket.Abort()
        Catch ex As Exception

        End Try
        Log.Warn($"CP [{BoxId}]: Websocket to EM closed")
    End Sub
    Public Function Decode(Message As String) As Boolean
        ' Strips the outer brackets: [2,"77","Heartbeat",{}] becomes 2,"77","Heartbeat",{}.
        Message = Message.Substring(1, Message.Length - 2)
        ' The payload is everything from the first "{" on, so nested objects and their commas stay
        ' whole; Split below is used only for the leading header fields.
        Dim JSON = Message.Substring(Message.IndexOf("{"))
        ' Array(1) is the ticket id and, in request frames, Array(2) is the action name; both lose
        ' their quotes, e.g. "77" becomes 77.
        Dim Array = Message.Split(","c)
        Array(1) = Array(1).Replace("""", "")
        Array(2) = Array(2).Replace("""", "")
        ' The first field is read as an integer and compared with MESSAGE_TYPES; a value matching
        ' no case makes Decode return False.
        Select Case CType(CInt(Array(0)), OCPPProviderClient.MESSAGE_TYPES)
            Case OCPPProviderClient.MESSAGE_TYPES.REQUEST
                ' The action name's position in EncodedCommands is taken as the COMMANDS value;
                ' EncodeRequest indexes the same list the other way. An unknown name gives -1,
                ' matches no case, raises nothing, and Decode still returns True.
                Select Case CType(EncodedCommands.IndexOf(Array(2)), IOCPPCommand.COMMANDS)
                    Case IOCPPCommand.COMMANDS.AUTHORIZE
                        ' Each request branch follows one pattern: deserialize into the action's
                        ' request type, wrap it in a new command object carrying the ticket id,
                        ' then raise the request event.
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPAuthorize.AuthorizeRequest)), CPAuthorize.AuthorizeRequest)
                        Dim Command = New CPAuthorize()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)

                    Case IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPBoot.BootRequest)), CPBoot.BootRequest)
                        Dim Command = New CPBoot()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)

                    Case IOCPPCommand.COMMANDS.HEARTBEAT
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPHeartbeat.HeartbeatRequest)), CPHeartbeat.HeartbeatRequest)
                        Dim Command = New CPHeartbeat()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)

                    Case IOCPPCommand.COMMANDS.START_TRANSACTION
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPStartTransaction.StartTransactionRequest)), CPStartTransaction.StartTransactionRequest)
                        Dim Command = New CPStartTransaction()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)

                    Case IOCPPCommand.COMMANDS.STOP_TRANSACTION
                        JSON = ToolTypes.Untranslate(JSON)
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPStopTransaction.StopTransactionRequest)), CPStopTransaction.StopTransactionRequest)
                        Dim Command = New CPStopTransaction()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)
                    Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPStatusNotification.StatusNotificationRequest)), CPStatusNotification.StatusNotificationRequest)
                        Dim Command = New CPStatusNotification()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)
                    Case IOCPPCommand.COMMANDS.METER_VALUES
                        ' MeterValues and StopTransaction (its transactionData) payloads pass
                        ' through ToolTypes.Untranslate before deserializing. The other actions are
                        ' read as received.
                        JSON = ToolTypes.Untranslate(JSON)
                        Dim Request = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPMeterValues.MeterValuesRequest)), CPMeterValues.MeterValuesRequest)
                        Dim Command = New CPMeterValues()
                        Command.TicketId = Array(1)
                        Command.Request = Request
                        RaiseEvent OnOCPPChargePointRequestReceived(Me, BoxId, Command)

                End Select
            Case OCPPProviderClient.MESSAGE_TYPES.RESPONSE
                ' Only a reply whose ticket id belongs to a command still in Transactions is
                ' handled; any other reply is silently skipped, and Decode still returns True.
                Dim FoundCommand = Transactions.Where(Function(c) c.TicketId = Array(1)).FirstOrDefault
                If Not FoundCommand Is Nothing Then
                    ' The response type is chosen from the stored command's own OCPPCommand,
                    ' because a reply frame carries no action name.
                    Select Case FoundCommand.OCPPCommand
                        Case IOCPPCommand.COMMANDS.CANCEL_RESERVATION
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPCancelReservation.CancelReservationResponse)), CPCancelReservation.CancelReservationResponse)
                            DirectCast(FoundCommand, CPCancelReservation).Response = Response
                        Case IOCPPCommand.COMMANDS.CHANGE_AVAILABILITY
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPChangeAvailability.ChangeAvailabilityResponse)), CPChangeAvailability.ChangeAvailabilityResponse)
                            DirectCast(FoundCommand, CPChangeAvailability).Response = Response
                        Case IOCPPCommand.COMMANDS.GET_CONFIGURATION
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPGetConfiguration.GetConfigurationResponse)), CPGetConfiguration.GetConfigurationResponse)
                            DirectCast(FoundCommand, CPGetConfiguration).Response = Response
                        Case IOCPPCommand.COMMANDS.CHANGE_CONFIG
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPChangeConfiguration.ChangeConfigurationResponse)), CPChangeConfiguration.ChangeConfigurationResponse)
                            DirectCast(FoundCommand, CPChangeConfiguration).Response = Response
                        Case IOCPPCommand.COMMANDS.REMOTE_START
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPRemoteStart.RemoteStartResponse)), CPRemoteStart.RemoteStartResponse)
                            DirectCast(FoundCommand, CPRemoteStart).Response = Response
                        Case IOCPPCommand.COMMANDS.REMOTE_STOP
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPRemoteStop.RemoteStopResponse)), CPRemoteStop.RemoteStopResponse)
                            DirectCast(FoundCommand, CPRemoteStop).Response = Response
                        Case IOCPPCommand.COMMANDS.RESERVE_NOW
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPReserveNow.ReserveNowResponse)), CPReserveNow.ReserveNowResponse)
                            DirectCast(FoundCommand, CPReserveNow).Response = Response
                        Case IOCPPCommand.COMMANDS.RESET
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPReset.ResetResponse)), CPReset.ResetResponse)
                            DirectCast(FoundCommand, CPReset).Response = Response
                        Case IOCPPCommand.COMMANDS.TRIGGER_MESSAGE
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPTriggerMessage.TriggerMessageResponse)), CPTriggerMessage.TriggerMessageResponse)
                            DirectCast(FoundCommand, CPTriggerMessage).Response = Response
                        Case IOCPPCommand.COMMANDS.UNLOCK
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPUnlock.UnlockResponse)), CPUnlock.UnlockResponse)
                            DirectCast(FoundCommand, CPUnlock).Response = Response
                        Case IOCPPCommand.COMMANDS.SET_CHARGING_PROFILE
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPSetChargingProfile.SetChargingProfileResponse)), CPSetChargingProfile.SetChargingProfileResponse)
                            DirectCast(FoundCommand, CPSetChargingProfile).Response = Response
                        Case IOCPPCommand.COMMANDS.CLEAR_CHARGING_PROFILE
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPClearChargingProfile.ClearChargingProfileResponse)), CPClearChargingProfile.ClearChargingProfileResponse)
                            DirectCast(FoundCommand, CPClearChargingProfile).Response = Response
                        Case IOCPPCommand.COMMANDS.SEND_LOCAL_LIST
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPSendLocalList.SendLocalListResponse)), CPSendLocalList.SendLocalListResponse)
                            DirectCast(FoundCommand, CPSendLocalList).Response = Response
                        Case IOCPPCommand.COMMANDS.GET_LOCAL_LIST_VERSION
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPGetLocalListVersion.GetLocalListVersionResponse)), CPGetLocalListVersion.GetLocalListVersionResponse)
                            DirectCast(FoundCommand, CPGetLocalListVersion).Response = Response
                        Case IOCPPCommand.COMMANDS.UPDATE_FIRMWARE
                            Dim Response = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(JSON, GetType(CPUpdateFirmware.UpdateFirmwareResponse)), CPUpdateFirmware.UpdateFirmwareResponse)
                            DirectCast(FoundCommand, CPUpdateFirmware).Response = Response
                    End Select
                    ' The event is raised before removal so handlers still see the command.
                    ' Afterwards, a second reply with the same ticket id finds nothing.
                    RaiseEvent OnOCPPChargePointResponseReceived(Me, BoxId, FoundCommand)
                    Transactions.Remove(FoundCommand)
                End If
            Case OCPPProviderClient.MESSAGE_TYPES.RESPONSE_ERROR
                'Has habido un error
                RaiseEvent OnErrorReceived(Me, JSON)
            Case Else
                Return False
        End Select


        ' True means the frame type was recognized, not that an event was raised.
        Return True

    End Function
    ''' <summary>
    ''' Builds and sends a request frame of the form [2,"ticket","Action",payload] for a command
    ''' started on this side.
    ''' </summary>
    Public Function EncodeRequest(OCPPObject As IOCPPCommand) As String
        Dim ObjectJSON = ""
        ' Recorded before sending so that Decode can match the reply; the entry stays even if Send
        ' later fails.
        Transactions.Add(OCPPObject)
        Select Case OCPPObject.OCPPCommand
            Case IOCPPCommand.COMMANDS.CANCEL_RESERVATION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPCancelReservation).Request)
            Case IOCPPCommand.COMMANDS.CHANGE_AVAILABILITY
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPChangeAvailability).Request)
            Case IOCPPCommand.COMMANDS.CHANGE_CONFIG
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPChangeConfiguration).Request)
            Case IOCPPCommand.COMMANDS.REMOTE_START
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPRemoteStart).Request)
            Case IOCPPCommand.COMMANDS.REMOTE_STOP
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPRemoteStop).Request)
            Case IOCPPCommand.COMMANDS.RESERVE_NOW
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPReserveNow).Request)
            Case IOCPPCommand.COMMANDS.RESET
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPReset).Request)
            Case IOCPPCommand.COMMANDS.TRIGGER_MESSAGE
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPTriggerMessage).Request)
            Case IOCPPCommand.COMMANDS.UNLOCK
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPUnlock).Request)
            Case IOCPPCommand.COMMANDS.SET_CHARGING_PROFILE
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPSetChargingProfile).Request)
            Case IOCPPCommand.COMMANDS.CLEAR_CHARGING_PROFILE
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPClearChargingProfile).Request)
            Case IOCPPCommand.COMMANDS.SEND_LOCAL_LIST
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPSendLocalList).Request)
            Case IOCPPCommand.COMMANDS.GET_LOCAL_LIST_VERSION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPGetLocalListVersion).Request)
            Case IOCPPCommand.COMMANDS.GET_CONFIGURATION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPGetConfiguration).Request)
            Case IOCPPCommand.COMMANDS.UPDATE_FIRMWARE
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPUpdateFirmware).Request)
        End Select
        ' Request types not listed above leave ObjectJSON empty.
        Log.Info($"Encoding Request {OCPPObject.OCPPCommand.ToString} to {BoxId}")


        ' For example, TicketId 42 with a serialized request {"a":1} gives [2,"42","<name at that
        ' EncodedCommands index>",{"a":1}].
        Dim MessageJson = $"[2,""{OCPPObject.TicketId}"",""{EncodedCommands(OCPPObject.OCPPCommand)}"",{ObjectJSON}]"
        Log.Info($"Sending OCPP: {MessageJson} to CP")
        ' Send is an Async Sub and is not awaited, so the next log line only means the send was
        ' started.
        Send(MessageJson)
        Log.Info("OCPP Command Sent")
        Return True
    End Function
    ''' <summary>
    ''' Answers a request the charge point sent, as [3,"ticket",payload], reusing the incoming
    ''' TicketId so the charge point can pair the reply. Nothing is added to Transactions, since no
    ''' reply is expected.
    ''' </summary>
    Public Function EncodeResponse(OCPPObject As IOCPPCommand) As String
        Dim ObjectJSON = ""
        Select Case OCPPObject.OCPPCommand
            Case IOCPPCommand.COMMANDS.AUTHORIZE
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPAuthorize).Response)
            Case IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPBoot).Response)
            Case IOCPPCommand.COMMANDS.HEARTBEAT
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPHeartbeat).Response)
            Case IOCPPCommand.COMMANDS.START_TRANSACTION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPStartTransaction).Response)
            Case IOCPPCommand.COMMANDS.STOP_TRANSACTION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPStopTransaction).Response)
            Case IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPStatusNotification).Response)
            Case IOCPPCommand.COMMANDS.METER_VALUES
                ObjectJSON = Newtonsoft.Json.JsonConvert.SerializeObject(DirectCast(OCPPObject, CPMeterValues).Response)
        End Select
        Log.Info($"Encoding Response {OCPPObject.OCPPCommand.ToString} to {BoxId}")


        ' With TicketId 77 and a serialized response {"b":2}, the frame is [3,"77",{"b":2}].
        Dim MessageJson = $"[3,""{OCPPObject.TicketId}"",{ObjectJSON}]"
        Log.Info($"Sending OCPP: {MessageJson} to CP")



        Send(MessageJson)
        Log.Info("OCPP Command Sent")
        Return True
    End Function
    ''' <summary>
    ''' Actions the charge point starts are answered, so their Response must be filled before
    ''' calling. Every other command goes out as a new request and its Request must be filled.
    ''' </summary>
    Public Sub Encode(OCPPObject As IOCPPCommand)
        Select Case OCPPObject.OCPPCommand
            Case IOCPPCommand.COMMANDS.AUTHORIZE, IOCPPCommand.COMMANDS.BOOT_NOTIFICATION, IOCPPCommand.COMMANDS.HEARTBEAT, IOCPPCommand.COMMANDS.STATUS_NOTIFICATION, IOCPPCommand.COMMANDS.METER_VALUES, IOCPPCommand.COMMANDS.START_TRANSACTION, IOCPPCommand.COMMANDS.STOP_TRANSACTION
                EncodeResponse(OCPPObject)
            Case Else
                EncodeRequest(OCPPObject)
        End Select

    End Sub
    ''' <summary>
    ''' Returns to the caller at its first Await, and errors are logged rather than thrown. The
    ''' whole string goes out as one final text frame, encoded with Encoding.Default, the same
    ''' encoding Receive decodes with.
    ''' </summary>
    Public Async Sub Send(Command As String)
        Try
            Dim Segment = New ArraySegment(Of Byte)(System.Text.Encoding.Default.GetBytes(Command))
            Log.Info($"External Websocket Message Sent to {BoxId}")
            Log.Info(Command)
            Await Socket.SendAsync(Segment, Net.WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None)
        Catch ex As Exception
            Log.Error($"Error Sending data to External Websocket {BoxId}. Cause {ex.Message}")
        End Try

    End Sub
    ''' <summary>
    ''' Loops until the socket is no longer Open, a Close frame arrives, Aborting is set, or an
    ''' exception occurs, then raises the socket-closed event once.
    ''' </summary>
    Public Async Function Receive() As Task
        Try
            Dim Result As Net.WebSockets.WebSocketReceiveResult
            Dim Data As ArraySegment(Of Byte)
            Dim Message As String
            Dim Cancelled As Boolean

            Cancelled = False
            Do While Not Cancelled
                If Socket.State = Net.WebSockets.WebSocketState.Open Then
                    Try
                        ' One rented buffer serves every part of the current message; each part
                        ' overwrites it, so its bytes are copied out before the next read.
                        Data = Buffers.ArrayPool(Of Byte).Shared.Rent(4096)
                        Result = Await Socket.ReceiveAsync(Data, Threading.CancellationToken.None)
                        ' If the rented array holds 4096 bytes, a 6000-byte message could arrive
                        ' as parts of 4096 and 1904 bytes, appended in order to Bytes.
                        Dim Bytes = Data.Take(Result.Count).ToList()
                        ' A message longer than the buffer arrives in parts, read on to its end.
                        Do Until Result.EndOfMessage
                            Result = Await Socket.ReceiveAsync(Data, Threading.CancellationToken.None)
                            Bytes.AddRange(Data.Take(Result.Count))
                        Loop
                        ' Uses "And", so both conditions are always evaluated; either a Close
                        ' frame or Aborting ends the loop without decoding.
                        If Result.MessageType <> Net.WebSockets.WebSocketMessageType.Close And Not Aborting Then
                            ' The rented array may be longer than requested and may hold old
                            ' bytes, so only the first Result.Count bytes of each part belong to
                            ' this message.
                            Message = Text.Encoding.Default.GetString(Bytes.ToArray())
                            Log.Info($"External Websocket Message Received from {BoxId}")
                            Log.Info(Message)
                            ' Any exception Decode throws on malformed text is caught below and
                            ' ends the loop, so the raw-message event is skipped for that message.
                            Decode(Message)
                            RaiseEvent OnExternalOCPPCommandReceived(Me, Message)
                        Else
                            Cancelled = True
                        End If
                    Catch ex As Exception
                        ' Any failure ends reading rather than retrying; the socket-closed event
                        ' still follows.
                        Log.Error($"Socket {Socket.State.ToString} Cause:{ex.Message}")
                        Cancelled = True
                    End Try
                Else
                    Cancelled = True
                End If
            Loop
            ' Reached on every way out of the loop, so listeners can rely on it as the single
            ' end-of-connection signal.
            RaiseEvent OnOCPPChargePointSocketClosed(Me)
        Catch ex As Exception
            Log.Error($"Error Receiving data from External Websocket {BoxId}. Cause {ex.Message}")
        End Try

    End Function
End Class
