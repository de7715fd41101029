Imports System.Collections.Concurrent

''' <summary>
''' An RS485 port polled by the program itself in place of the STM board: it keeps the profile
''' cards it is sent and polls each device on its port.
''' Every PollingTime ms a profile's payload goes to its device in the profile's protocol and
''' address, and the reply (IsTimeout when none came) is raised as a CardAnswer of the profile's
''' owner. A command card goes to its owner's device in turn; its reply carries the command's
''' ticket. One request is on the bus at a time, in the order they came.
''' </summary>
Public Class BusChannel
    Implements ICardsChannel

    ''' <summary>
    ''' Milliseconds a device has to reply. The installation gives each charge point 150 ms of a
    ''' channel's polling time, but replies reach the program through the thread pool, which on a
    ''' busy machine took longer than that; only a silent device uses the whole wait.
    ''' </summary>
    Private Const REPLY_TIMEOUT As Integer = 500

    Public Property ID As String Implements ICardsChannel.ID
    Public ReadOnly Property IsConnected As Boolean Implements ICardsChannel.IsConnected
        Get
            Return oDev IsNot Nothing AndAlso oDev.IsConnected
        End Get
    End Property

    Public Event OnDisconnected(sender As Object) Implements ICardsChannel.OnDisconnected
    Public Event OnCardReceived(sender As Object, Card As List(Of Byte)) Implements ICardsChannel.OnCardReceived
    Public Event OnCardAnswerReceived(sender As Object, Card As CardAnswer) Implements ICardsChannel.OnCardAnswerReceived

    Private WithEvents oDev As SerialDevice
    Private ReadOnly Profiles As New ConcurrentDictionary(Of Byte, CardProfile)
    Private ReadOnly Requests As New BlockingCollection(Of Card)
    Private ReadOnly Polling As New ConcurrentDictionary(Of CardProfile, Boolean)
    Private Worker As Threading.Thread
    Private ReadOnly Received As New List(Of Byte)
    Private ReadOnly DataArrived As New Threading.AutoResetEvent(False)

    Public Sub New(Channel As Common.CHANNELS)
        ID = Channel.ToString()
    End Sub

    ''' <summary>
    ''' Opens the port (at the serial server's 115200 baud) and polls the profiles kept so far;
    ''' profiles sent later are polled from then on.
    ''' </summary>
    Public Function Start(PortName As String) As Boolean
        If oDev IsNot Nothing Then oDev.Close()
        oDev = New SerialDevice With {.Comm = PortName, .Bauds = 115200, .Is485 = True}
        Common.Log.Info($"Open RS485 Channel {ID} Port {PortName} to 115200")
        If Not oDev.Connect() Then Return False
        If Worker Is Nothing Then
            Worker = New Threading.Thread(AddressOf Run) With {.IsBackground = True, .Name = $"Bus {ID}"}
            Worker.Start()
        End If
        For Each Profile In Profiles.Values
            If Profile.PollingTime > 0 Then Profile.Start()
        Next
        Return True
    End Function

    Public Function Close() As Boolean
        For Each Profile In Profiles.Values
            Profile.Stop()
        Next
        If oDev Is Nothing Then Return False
        oDev.Close()
        Common.Log.Info($"RS485 Channel {ID} Closed")
        Return True
    End Function

    ''' <summary>
    ''' Subscribers send their commands typed as Card. The board's own cards (STM, SUI, UPD) have
    ''' no device here.
    ''' </summary>
    Public Function SendCard(Card As Card) As Boolean Implements ICardsChannel.SendCard
        If TypeOf Card Is CardCommand Then Return SendCard(DirectCast(Card, CardCommand))
        If TypeOf Card Is CardProfile Then Return SendCard(DirectCast(Card, CardProfile))
        Return False
    End Function

    ''' <summary>
    ''' True means queued; the reply comes as a CardAnswer with the command's ticket.
    ''' </summary>
    Public Function SendCard(Card As CardCommand) As Boolean Implements ICardsChannel.SendCard
        If Not IsConnected Then Return False
        Requests.Add(Card)
        Return True
    End Function

    ''' <summary>
    ''' Keeps the profile in place of the owner's previous one. A PollingTime of 0 is not polled.
    ''' </summary>
    Public Function SendCard(Card As CardProfile) As Boolean Implements ICardsChannel.SendCard
        Dim Previous As CardProfile = Nothing
        If Profiles.TryGetValue(Card.Owner, Previous) Then
            Previous.Stop()
            RemoveHandler Previous.OnPollTime, AddressOf Profile_OnPollTime
        End If
        Profiles(Card.Owner) = Card
        AddHandler Card.OnPollTime, AddressOf Profile_OnPollTime
        If IsConnected AndAlso Card.PollingTime > 0 Then Card.Start()
        Return True
    End Function

    ''' <summary>
    ''' On a timer thread: the poll waits in the queue for the bus, at most once.
    ''' </summary>
    Private Sub Profile_OnPollTime(Sender As Object)
        If Polling.TryAdd(Sender, True) Then Requests.Add(Sender)
    End Sub

    ''' <summary>
    ''' The bus, on its own thread: the port's data events come through the thread pool, so the
    ''' wait for a reply must not hold a pool thread.
    ''' </summary>
    Private Sub Run()
        For Each Card As Card In Requests.GetConsumingEnumerable()
            Try
                Dim Profile As CardProfile = Nothing
                If TypeOf Card Is CardProfile Then
                    Profile = Card
                    Polling.TryRemove(Profile, Nothing)
                    RaiseAnswer(Profile.Owner, "", Request(Profile, Profile.Payload))
                Else
                    Dim Command As CardCommand = Card
                    If Profiles.TryGetValue(Command.Owner, Profile) Then
                        RaiseAnswer(Command.Owner, Command.TicketId, Request(Profile, Command.Payload))
                    Else
                        RaiseAnswer(Command.Owner, Command.TicketId, Nothing)
                    End If
                End If
            Catch ex As Exception
                Common.Log.Error($"RS485 Channel {ID}: card for {Card.Owner} not processed: {ex.Message}")
            End Try
        Next
    End Sub

    Private Sub RaiseAnswer(Owner As Byte, TicketId As String, Reply As List(Of Byte))
        Dim Answer As New CardAnswer With {.Owner = Owner, .TicketId = TicketId, .IsTimeout = Reply Is Nothing, .Payload = If(Reply, New List(Of Byte))}
        RaiseEvent OnCardAnswerReceived(Me, Answer)
    End Sub

    ''' <summary>
    ''' Writes Payload to the profile's device and waits REPLY_TIMEOUT ms for its reply: the
    ''' frame's payload, or for Modbus the registers after two bytes (address and function, the
    ''' bytes CGE300 skips in what the board relays). Nothing when no reply came.
    ''' </summary>
    Private Function Request(Profile As CardProfile, Payload As List(Of Byte)) As List(Of Byte)
        Dim Protocol As IProtocol
        Select Case Profile.Protocol
            Case IProtocol.PROTOCOLS.DORRERIX_EX
                Protocol = New ProtocolDorrerixExtended
            Case IProtocol.PROTOCOLS.MODBUS
                Protocol = New ProtocolModbusRTU
            Case Else
                Protocol = New ProtocolDorrerix
        End Select
        Protocol.SetAddress(Profile.Address)
        SyncLock Received
            Received.Clear()
        End SyncLock
        If oDev Is Nothing OrElse Not oDev.Write(Protocol.Encode(Payload).ToArray()) Then Return Nothing

        Dim Deadline = Environment.TickCount64 + REPLY_TIMEOUT
        Do
            Dim Chunk As List(Of Byte)
            SyncLock Received
                Chunk = Received.ToList()
                Received.Clear()
            End SyncLock
            If Chunk.Count > 0 AndAlso Protocol.Decode(Chunk) Then
                If Profile.Protocol = IProtocol.PROTOCOLS.MODBUS Then Protocol.Payload.InsertRange(0, {CByte(Profile.Address), 3})
                Return Protocol.Payload
            End If
        Loop While DataArrived.WaitOne(CInt(Math.Max(0, Deadline - Environment.TickCount64)))
        Return Nothing
    End Function

    Private Sub oDev_IncommingData(Data As List(Of Byte)) Handles oDev.IncommingData
        SyncLock Received
            Received.AddRange(Data)
        End SyncLock
        DataArrived.Set()
    End Sub

    Private Sub oDev_ConnectionError(Sender As Object) Handles oDev.ConnectionError
        RaiseEvent OnDisconnected(Me)
    End Sub
End Class
