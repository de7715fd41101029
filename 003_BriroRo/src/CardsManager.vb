Public Class CardsManager
    Public Shared Managers As List(Of CardsManager) = New List(Of CardsManager)
    Public WithEvents Channel As ICardsChannel
    Dim _ChannelId As Common.CHANNELS
    Dim _Subscriptors As List(Of ICardSubscriptor)
    Dim _PortName As String

    Private Sub Channel_OnCardReceived(Sender As Object, Payload As List(Of Byte)) Handles Channel.OnCardReceived
        Try
            ' The first payload byte selects the card type. Unknown types fall through and are
            ' ignored.
            Select Case CType(Payload(0), Card.CARD_TYPES)
                Case Card.CARD_TYPES.IDENTIFICATION
                    ' Se ha recibido la identificación de una tarjeta. Necesitamos una variable, pasándola por parámetro a un procedimiento que la completará 
                    Dim _Card As CardDeviceId = New CardDeviceId
                    _Card.DecodeBin(Payload)
                    Common.Log.Info($"Card Manager: New Channel Stablished. Kind: {_Card.Device} / {_Card.Name} ")
                    ' Only identification names containing these markers change the clock or the
                    ' recorded firmware version.
                    If _Card.Name.Contains("TS[") Then
                        If System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Linux) Then 'Se actualiza la fecha solo en Linux si no se ha validado
                            ' The device time is applied only once, until something clears
                            ' DateTimeIsValid.
                            If LinuxManager.DateTimeIsValid = False Then LinuxManager.UpdateTime(_Card.Name)
                        End If
                        ' The clock is marked valid on every platform, and only after the update.
                        ' Later identifications therefore never reset the clock again, and on
                        ' non-Linux systems it is never touched.
                        LinuxManager.DateTimeIsValid = True 'Se deja marcada como válida la fecha
                    End If
                    If _Card.Name.Contains("VER[") Then
                        Versions.SetSTMVersion(_Card.Name)
                    End If

                    ' El perfil puede ser un cambio o bien la identificación de los afluentes
                    ' Recorremos todos los subscriptores y les enviamos un mensaje de perfil
                    NotifyProfiles()
                Case Card.CARD_TYPES.COMMAND
                    ' Command, profile and client command cards are only decoded, not routed. A
                    ' malformed one is still logged through the Catch.
                    Dim _Card As New CardCommand
                    _Card.DecodeBin(Payload)
                    ' Las tarjetas de comando del cliente van dirigidas al servidor (AVL)
                Case Card.CARD_TYPES.PROFILE
                    Dim _Card As New CardProfile
                    _Card.DecodeBin(Payload)
                    ' De momento no tenemos en cuenta los mensajes de perfil de cliente
                Case Card.CARD_TYPES.ANSWER
                    Dim _Card As CardAnswer = New CardAnswer
                    _Card.DecodeBin(Payload)
                    ' Localizamos al subscriptor y le enviamos la ANSWER
                    Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = _Card.Owner).SingleOrDefault()
                    If _Subscriptor IsNot Nothing Then _Subscriptor.ProcessCard(_Card)
                Case Card.CARD_TYPES.SUI_ANSWER
                    Dim _Card As CardSUIAnswer = New CardSUIAnswer
                    _Card.DecodeBin(Payload)
                    ' Localizamos al subscriptor y le enviamos la ANSWER
                    Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = _Card.Owner).SingleOrDefault()
                    If _Subscriptor IsNot Nothing Then _Subscriptor.ProcessCard(_Card)
                Case Card.CARD_TYPES.SUI_COMMAND
                    ' Las tarjetas de comando son enviadas desde el cliente y dirigidas al servidor que las procesará
                    Dim _Card As New CardSUICommand
                    _Card.DecodeBin(Payload)
                Case Card.CARD_TYPES.UPD_ANSWER
                    Dim _Card As CardUPDAnswer = New CardUPDAnswer
                    _Card.DecodeBin(Payload)
                    ' Localizamos al subscriptor y le enviamos la ANSWER
                    Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = _Card.Owner).SingleOrDefault()
                    If _Subscriptor IsNot Nothing Then _Subscriptor.ProcessCard(_Card)
                Case Card.CARD_TYPES.UPD_COMMAND
                    ' Las tarjetas de comando son enviadas desde el cliente y dirigidas al servidor que las procesará
                    Dim _Card As New CardUPDCommand
                    _Card.DecodeBin(Payload)
                Case Card.CARD_TYPES.STM_ANSWER
                    Dim _Card As CardSTMAnswer = New CardSTMAnswer
                    _Card.DecodeBin(Payload)
                    ' Localizamos al subscriptor y le enviamos la ANSWER
                    Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = _Card.Owner).SingleOrDefault()
                    If _Subscriptor IsNot Nothing Then _Subscriptor.ProcessCard(_Card)
                Case Card.CARD_TYPES.STM_COMMAND
                    ' Las tarjetas de comando son enviadas desde el cliente y dirigidas al servidor que las procesará
                    Dim _Card As New CardSTMCommand
                    _Card.DecodeBin(Payload)
            End Select
        Catch ex As Exception
            ' Failures in decoding, and in a subscriber's ProcessCard, both end here. The card is
            ' dropped and only its type is logged.
            Common.Log.Error($"Error Decoding Card Type: {CType(Payload(0), Card.CARD_TYPES)}")
        End Try
    End Sub

    Private Sub Channel_OnCardAnswerReceived(Sender As Object, Card As CardAnswer) Handles Channel.OnCardAnswerReceived
        ' Unlike the Select above, this path has no Try. An exception from the lookup or from
        ' ProcessCard reaches the channel that raised the event.
        Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = Card.Owner).SingleOrDefault()
        If _Subscriptor IsNot Nothing Then _Subscriptor.ProcessCard(Card)
    End Sub

    Private Sub Channel_OnDisconnected(Sender As Object) Handles Channel.OnDisconnected

    End Sub
    Public Property ChannelId As Common.CHANNELS
        Get
            Return _ChannelId
        End Get
        Set(value As Common.CHANNELS)
            _ChannelId = value
        End Set
    End Property
    Public Property Subscriptors As List(Of ICardSubscriptor)
        Get
            Return _Subscriptors
        End Get
        Set(value As List(Of ICardSubscriptor))
            _Subscriptors = value
        End Set
    End Property
    Public Sub New()
        Subscriptors = New List(Of ICardSubscriptor)
        Channel = New SerialServerClient
        ChannelId = Common.CHANNELS.SERIAL_SERVER
    End Sub
    Public Sub New(Channel As Common.CHANNELS)
        Subscriptors = New List(Of ICardSubscriptor)
        ' The parameter shadows the Channel field, so Me is required to assign the channel object.
        Me.Channel = New BusChannel(Channel)
        ChannelId = Channel
    End Sub

    Public Function Start() As Boolean
        ' ChannelId must match the concrete channel type set in the constructor, or DirectCast
        ' throws.
        If ChannelId <> Common.CHANNELS.SERIAL_SERVER Then Return DirectCast(Channel, BusChannel).Start(PortName) Else Return DirectCast(Channel, SerialServerClient).Start(PortName)
    End Function
    Public Function Close() As Boolean
        If ChannelId <> Common.CHANNELS.SERIAL_SERVER Then Return DirectCast(Channel, BusChannel).Close() Else Return DirectCast(Channel, SerialServerClient).Close()
    End Function
    Public Property PortName As String
        Get
            Return _PortName
        End Get
        Set(value As String)
            _PortName = value
        End Set
    End Property

    Public Function ResetChannel() As Boolean
        If ChannelId = Common.CHANNELS.SERIAL_SERVER Then
            ' A reset is possible only on the serial server. Bus channels always report False.
            Return DirectCast(Channel, SerialServerClient).ResetSend()
        Else
            Return False
        End If
    End Function
    Public Sub UnRegister(Subscriptor As ICardSubscriptor)
        Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = Subscriptor.Id).SingleOrDefault()
        ' An unknown Id is ignored silently.
        If _Subscriptor Is Nothing Then Return
        Subscriptors.Remove(_Subscriptor)
        Common.Log.Info($"CardsManager: Subscriptor Removed {Subscriptor.Id}")
    End Sub

    Public Sub Register(Subscriptor As ICardSubscriptor)
        Dim _Subscriptor As ICardSubscriptor = Subscriptors.Where(Function(s) s.Id = Subscriptor.Id).SingleOrDefault()
        If _Subscriptor IsNot Nothing Then Return
        Subscriptors.Add(Subscriptor)
        ' On the serial server no profile is sent at registration. Subscribers get one only when a
        ' device identifies itself.
        If ChannelId <> Common.CHANNELS.SERIAL_SERVER Then SendCard(Subscriptor.GenerateProfileCard)
        Common.Log.Info($"CardsManager: New Subscriptor Added {Subscriptor.Id}")
    End Sub

    Public Function SendCard(Card As Card) As Boolean
        ' Without a channel, sending reports False instead of throwing.
        If Channel IsNot Nothing Then Return Channel.SendCard(Card) Else Return False
    End Function

    Public Function SendCard(Card As CardCommand) As Boolean
        If Channel IsNot Nothing Then Return Channel.SendCard(Card) Else Return False
    End Function

    Public Function SendCard(Card As CardProfile) As Boolean
        If Channel IsNot Nothing Then Return Channel.SendCard(Card) Else Return False
    End Function

    Public Function NotifyProfiles() As Boolean
        For Each Subscriptor As ICardSubscriptor In Subscriptors
            ' The subscriber with Id &HFE is skipped here, but Register still sends its profile on
            ' bus channels.
            If Subscriptor.Id <> Card.GALRORO_OWNER Then SendCard(Subscriptor.GenerateProfileCard)
        Next
        Return True
    End Function
    Public Shared Sub StartActiveManagers()
        For Each _Manager As CardsManager In Managers
            ' The result of Start is not checked, so a manager that fails to open stays in the
            ' list.
            _Manager.Start()
        Next
    End Sub
    Public Shared Function GetManager(Channel As Common.CHANNELS) As CardsManager
        ' ChanneId debe ser el puerto del RS-485 donde está conectada la interfaz que envía y recibe
        If Managers(0).ChannelId = Common.CHANNELS.SERIAL_SERVER Then Return Managers(0)
        For Each _Manager As CardsManager In Managers
            If _Manager.ChannelId = Channel Then Return _Manager
        Next
        Return Nothing
    End Function

End Class
