Imports System.Collections.Concurrent
Imports System.Timers

''' <summary>
''' Sends queued cards one at a time: the head card stays queued until an ACK with its sequence
''' arrives, and is resent when the timer fires first.
''' </summary>
Public Class SerialServerClient
    Implements ICardsChannel

#Region "Properties"
    Public Property ID As String Implements ICardsChannel.ID
    Public ReadOnly Property IsConnected As Boolean Implements ICardsChannel.IsConnected

    ''' <summary>
    ''' Milliseconds to wait for an ACK before resending the head card.
    ''' </summary>
    Private TIMEOUT As Integer = 2000

    Private WithEvents oDev As IDevice
    Private oProtocol As IProtocol
    ' Disconnessione evento forzata
    Private WithEvents tmrTimeout As Timer
    Public Property ActiveCommand As CardCommand
    Private Property TxCards As New ConcurrentQueue(Of Card)
    Private Property TxCardInProcess As Boolean = False
    Private Property Sequence As Byte = 1
    Private Property RemoteAckSeq As Byte
    Private Property LocalAckSeq As Byte?
    Private Property RemoteCPULoad As Byte = 0
    Public Property OnlySTMCommands As Boolean = False

#End Region



#Region "Events"
    Public Event OnSerialClosed(ByVal Sender As Object)
    Public Event OnIdCardReceived(ByVal Sender As Object, Card As CardDeviceId)
    Public Event OnDisconnected(ByVal sender As Object) Implements ICardsChannel.OnDisconnected
    Public Event OnCardReceived(ByVal sender As Object, Card As List(Of Byte)) Implements ICardsChannel.OnCardReceived
    Public Event OnCardAnswerReceived(ByVal sender As Object, Card As CardAnswer) Implements ICardsChannel.OnCardAnswerReceived

#End Region


#Region "Methods"

    Public Function Start(PortName As String) As Boolean
        SetProtocol(IProtocol.PROTOCOLS.DORRERIX_EX)
        SetCommAndBauds(PortName, 115200, True)
        Common.Log.Info($"Open Serial Server Port {PortName} to 115200")

        tmrTimeout = New Timer
        tmrTimeout.Interval = TIMEOUT
        ' Fires once per send; CardSend restarts it every time it transmits.
        tmrTimeout.AutoReset = False
        OnlySTMCommands = False

        ' IsConnected becomes True only here, so SendCard rejects every card until Connect
        ' succeeds.
        If Connect() Then
            ErrorsManager.Clear("Electron Manager", UserError.ERROR_CODES.NO_INTERNAL_COMMUNICATION)
            _IsConnected = True
            Return True
        Else
            ErrorsManager.Add("Electron Manager", UserError.ERROR_CODES.NO_INTERNAL_COMMUNICATION, UserError.ERROR_LEVELS.ERROR)
            Return False

        End If

    End Function

    ''' <summary>
    ''' Imposta protocollo e indirizzo se previsto. Vengono impostati di default valori: NO TEST, START KEY standard, END KEY standard, ADDRESS setting
    ''' </summary>
    ''' <param name="ProtocolType">Tipo di protocollo in fase di abilitazione</param>
    ''' <param name="Address">Indirizzo</param>
    ''' <see cref="IProtocol.PROTOCOLS"/>
    Public Function SetProtocol(ProtocolType As IProtocol.PROTOCOLS, Optional Address As UInt16 = 1) As Boolean
        Select Case ProtocolType
            Case IProtocol.PROTOCOLS.DORRERIX
                oProtocol = New ProtocolDorrerix
            Case IProtocol.PROTOCOLS.DORRERIX_EX
                oProtocol = New ProtocolDorrerixExtended
            Case IProtocol.PROTOCOLS.MODBUS
                oProtocol = New ProtocolModbusRTU
        End Select
        oProtocol.SetAddress(Address)
        Return True
    End Function

    ''' <summary>
    ''' Imposta un dispositivo di comunicazione seriale (RS485/422/232)
    ''' </summary>
    ''' <param name="Comm">URI della comunicazione. Es. COM1</param>
    ''' <param name="Bauds">BaudRate a cui aprire la porta seriale. Es 19200, 38400...</param>
    Public Function SetCommAndBauds(Comm As String, Bauds As UInt32, Is485 As Boolean) As Boolean
        Dim OSerial As New SerialDevice
        OSerial.Comm = Comm
        OSerial.Bauds = Bauds
        OSerial.Is485 = Is485
        oDev = OSerial
        Return True
    End Function

    ''' <summary>
    ''' Connessione attraverso il dispositivo e aspetta un certo numero di secondi la connessione.
    ''' </summary>
    ''' <returns></returns>
    Public Function Connect() As Boolean
        If oDev Is Nothing Then Return False

        Return oDev.Connect()
    End Function

    ''' <summary>
    ''' Chiude la porta seriale
    ''' </summary>
    ''' <returns></returns>
    Public Function Close() As Boolean
        If oDev Is Nothing Then Return False

        oDev.Close()
        Common.Log.Info($"Serial Port Closed")

        _IsConnected = False
        Return True
    End Function

    Private Sub oDev_ConnectionError(Sender As Object) Handles oDev.ConnectionError
        RaiseEvent OnDisconnected(Me)
    End Sub

    Private Sub oDev_IncommingData(data As List(Of Byte)) Handles oDev.IncommingData

        ' Handles every frame in this chunk while Decode returns True. Payload byte 0 is the card
        ' type, byte 1 the owner, byte 2 the sequence.
        While oProtocol.Decode(data)

            Select Case CType(oProtocol.Payload(0), Card.CARD_TYPES)
                Case Card.CARD_TYPES.ACKNOWLEDGE
                    ' The queue, the flag and the sequence change under one lock, as CardAddTx,
                    ' the timer and this thread all send.
                    SyncLock TxCards
                        ' Non server neanche di mandarmi l'ACK quindi TxCardInProcess diventa FALSE
                        TxCardInProcess = False
                        tmrTimeout.Stop()
                        RemoteAckSeq = oProtocol.Payload(2)
                        ' CPU load is read only from ACKs longer than three bytes; otherwise the
                        ' previous value is kept.
                        If oProtocol.Payload.Count > 3 Then RemoteCPULoad = oProtocol.Payload(3)
                        ' Verifico se il carico delle CPU è alto e non posso gestire la ricezione di un pacchetto
                        ' Se è alto aspetto tre secondi
                        If (RemoteCPULoad > 90) Then
                            Common.Log.Error($"CPU {RemoteCPULoad} Overload")
                            ' Waits 3 s on a background task before removing the acknowledged card
                            ' and sending the next. TxCardInProcess stays True meanwhile, so CardAddTx
                            ' only queues and does not send the acknowledged card again.
                            TxCardInProcess = True
                            Task.Run(Function()
                                         System.Threading.Thread.Sleep(3000)
                                         SyncLock TxCards
                                             TxCardInProcess = False
                                             Return CardSend(True)
                                         End SyncLock
                                     End Function)
                        Else
                            CardSend(True)
                        End If
                    End SyncLock

                Case Else
                    ' An STM_COMMAND card drops every queued card, including the one waiting for
                    ' its ACK.
                    If oProtocol.Payload(0) = Card.CARD_TYPES.STM_COMMAND Then
                        ' Errore nella acquisizione di una carta. Vuol dire che la scheda si è resettata
                        ' quindi elimino tutti i comandi inviat senza risposta
                        TxCards.Clear()
                    End If
                    ' Every non-ACK card is acknowledged with its own owner and sequence bytes.
                    LocalAckSeq = oProtocol.Payload(2)
                    ' Quando ricevo una scheda che non è un ACK mi rispondono con lo stesso protocollo. Se ho appena ricevuto
                    ' un ACK e aspetto un ACK non devo mandarne per forza data indietro
                    ' Non postare un ack su un IDENTITY CARD: gia lo fa lui
                    If oProtocol.Payload(0) <> Card.CARD_TYPES.IDENTIFICATION Then
                        RaiseEvent OnCardReceived(Me, oProtocol.Payload)
                        AckSend(oProtocol.Payload(1), oProtocol.Payload(2))
                    Else
                        AckSend(oProtocol.Payload(1), oProtocol.Payload(2))
                        RaiseEvent OnCardReceived(Me, oProtocol.Payload)
                    End If
            End Select
        End While

    End Sub

    ''' <summary>
    ''' The head card is resent unchanged, keeping its sequence, so a late ACK still matches it.
    ''' </summary>
    Private Sub tmrTimeout_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrTimeout.Elapsed
        SyncLock TxCards
            TxCardInProcess = False
            CardSend(False)
        End SyncLock
    End Sub


    Public Function SendCard(Card As Card) As Boolean Implements ICardsChannel.SendCard
        ' True means queued, not delivered; cards filtered out by OnlySTMCommands also return
        ' True.
        If Not IsConnected Then Return False
        CardAddTx(Card)
        Return True
    End Function

    Public Function SendCard(Card As CardCommand) As Boolean Implements ICardsChannel.SendCard
        If Not IsConnected Then Return False
        CardAddTx(Card)
        Return True
    End Function

    Public Function SendCard(Card As CardProfile) As Boolean Implements ICardsChannel.SendCard
        If Not IsConnected Then Return False
        CardAddTx(Card)
        Return True
    End Function


    ''' <summary>
    ''' Resetta il sistema, pulendo tutti i pacchetti in coda e procede con un reset della caeda in croce
    ''' </summary>
    ''' <returns></returns>
    Public Function ResetSend() As Boolean
        TxCards.Clear()
        Dim oCard As New CardSTMCommand
        oCard.Owner = Card.GALRORO_OWNER
        oCard.TicketId = TicketManager.GetTicket
        oCard.Action = CardSTMCommand.ACTIONS.RESET
        ' Payload due to Security Check
        oCard.Payload = New List(Of Byte)
        ' Written straight to the device, outside the queue, with no sequence and no ACK wait.
        Send(oCard.EncodeBin)

        Return True
    End Function

    Private Sub CardAddTx(Card As Card)
        ' While set, only UPD, STM and SUI commands are queued; every other card is dropped
        ' silently.
        If OnlySTMCommands Then
            ' Se vi sono aggiornamenti in corso invio solo comandi STM
            If Card.Type <> Card.CARD_TYPES.UPD_COMMAND And Card.Type <> Card.CARD_TYPES.STM_COMMAND And Card.Type <> Card.CARD_TYPES.SUI_COMMAND Then Return
        End If

        SyncLock TxCards
            TxCards.Enqueue(Card)
            ' If a card is already waiting for an ACK, this one is sent after that ACK or a timeout.
            If Not TxCardInProcess Then CardSend(False)
        End SyncLock

        ' Verifico se un comando STM sia di stop monitor
        If Card.Type = BriroRo.Card.CARD_TYPES.STM_COMMAND Then
            Dim oCard As CardSTMCommand = Card

            If oCard.Action = CardSTMCommand.ACTIONS.STOP_MONITOR Then
                OnlySTMCommands = True
            End If

            If oCard.Action = CardSTMCommand.ACTIONS.START_MONITOR Then
                ' Nothing converts to False for a Boolean, so START_MONITOR lifts the filter.
                OnlySTMCommands = Nothing
            End If
        End If
    End Sub


    ''' <summary>
    ''' Invia il pacchetto successivo di una coda. Se RemoveFirst viene eseguito un controllo se tra i messaggi in coda da inviare debba essere eliminato dalla coda in quanto
    ''' già inviato con successo sull'altro lato. Ritorna TRUE se l'invio ha avuto successo.
    ''' </summary>
    ''' <param name="RemoveFirst">Verifica se il primo della lista debba essere sfilato</param>
    ''' <returns>TRUE Successo</returns>
    Private Function CardSend(RemoveFirst As Boolean) As Boolean
        Dim Card As Card = Nothing
        Try
            If RemoveFirst AndAlso TxCards.Count > 0 Then
                TxCards.TryPeek(Card)
                ' E`ora che verifichi se rimuovere il Primo Card
                If Card.Seq = RemoteAckSeq Then
                    TxCards.TryDequeue(Card)
                End If
            End If

            If TxCards.Count > 0 Then
                TxCardInProcess = True
                tmrTimeout.Start()
                If TxCards.TryPeek(Card) Then
                    ' In caso che la carta non abbia un valore sequenziale vado a posizionare quello locale che viene ricreato
                    If Card.Seq = 0 Then
                        Card.Seq = Sequence
                        ' Sequence runs 1 to 255 and never 0: after 255 the next card gets 1.
                        If Sequence = 255 Then Sequence = 1 Else Sequence += 1
                    End If
                    Send(Card.EncodeBin)
                End If
            End If
        Catch Err As Exception
            TxCardInProcess = False
            ' On any exception the head card is discarded, so the next card can be sent.
            If TxCards.Count > 0 Then TxCards.TryDequeue(Card)
            Common.Log.Error($"Card Queue Empty and try to send {Err.Message}")
        End Try

        Return True
    End Function

    Private Function AckSend(Owner As Byte, Seq As Byte) As Boolean
        Dim AckCard As New CardAcknowledge
        AckCard.Owner = Owner
        AckCard.Seq = Seq
        Send(AckCard.EncodeBin)
        Return True
    End Function


    Private Function Send(data As List(Of Byte)) As Boolean
        If oDev Is Nothing Then Return False

        Return oDev.Write(oProtocol.Encode(data).ToArray)
    End Function
#End Region

End Class
