''' <summary>
''' A link that carries cards to and from the devices of one channel: the STM board
''' (SerialServerClient) or an RS485 port polled by the program itself (BusChannel).
''' </summary>
Public Interface ICardsChannel
    Property ID As String
    ReadOnly Property IsConnected As Boolean
    Event OnDisconnected(sender As Object)
    Event OnCardReceived(sender As Object, Card As List(Of Byte))
    Event OnCardAnswerReceived(sender As Object, Card As CardAnswer)
    Function SendCard(Card As Card) As Boolean
    Function SendCard(Card As CardCommand) As Boolean
    Function SendCard(Card As CardProfile) As Boolean
End Interface
