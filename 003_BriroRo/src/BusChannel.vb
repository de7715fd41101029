''' <summary>
''' An RS485 port polled by the program itself in place of the STM board: it keeps the profile
''' cards it is sent and polls each device on its port.
''' </summary>
Public Class BusChannel
    Implements ICardsChannel

    Public Property ID As String Implements ICardsChannel.ID
    Public ReadOnly Property IsConnected As Boolean Implements ICardsChannel.IsConnected
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Event OnDisconnected(sender As Object) Implements ICardsChannel.OnDisconnected
    Public Event OnCardReceived(sender As Object, Card As List(Of Byte)) Implements ICardsChannel.OnCardReceived
    Public Event OnCardAnswerReceived(sender As Object, Card As CardAnswer) Implements ICardsChannel.OnCardAnswerReceived

    Public Sub New(Channel As Common.CHANNELS)
        ID = Channel.ToString()
    End Sub

    Public Function Start(PortName As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function Close() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function SendCard(Card As Card) As Boolean Implements ICardsChannel.SendCard
        Throw New NotImplementedException()
    End Function

    Public Function SendCard(Card As CardCommand) As Boolean Implements ICardsChannel.SendCard
        Throw New NotImplementedException()
    End Function

    Public Function SendCard(Card As CardProfile) As Boolean Implements ICardsChannel.SendCard
        Throw New NotImplementedException()
    End Function
End Class
