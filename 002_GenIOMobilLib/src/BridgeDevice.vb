Imports System.ComponentModel
Imports System.Net.Sockets
''' <summary>
''' Relays bytes between a local IDevice and a TCP server. Device data is written to the socket, and
''' socket data is written to the device once the first message has supplied the board ID. The byte
''' counters raise PropertyChanged from the device and socket threads.
''' </summary>
Public Class BridgeDevice
    Implements INotifyPropertyChanged
    Private _ID As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
    End Property
    Private _UploadedBytes As Integer
    Public Property UploadedBytes As Integer
        Get
            Return _UploadedBytes
        End Get
        Set(value As Integer)
            _UploadedBytes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UploadedBytes"))
        End Set
    End Property
    Public Property DownloadedBytes As Integer
        Get
            Return _DownloadedBytes
        End Get
        Set(value As Integer)
            _DownloadedBytes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DownloadedBytes"))
        End Set
    End Property
    Private _DownloadedBytes As Integer
    Public Property Ip As String
    Public Property Port As Integer
    Private WithEvents oDev As IDevice
    Private Const BUFFER_SIZE As Integer = 4096
    ''' <summary>
    ''' Shared by the read chain; each callback consumes the buffer before starting the next read,
    ''' so one read is pending at a time per connection.
    ''' </summary>
    Private buffer(BUFFER_SIZE) As Byte

    Private Client As TcpClient
    Private NetStream As NetworkStream
    Private NetWriter As IO.BinaryWriter
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Only stores the device and returns True; from then on its IncommingData events are handled
    ''' through WithEvents.
    ''' </summary>
    Public Function SetDevice(ByVal Dev As IDevice) As Boolean
        oDev = Dev
        Return True
    End Function
    ''' <summary>
    ''' Device data is dropped while no connection exists.
    ''' </summary>
    Private Sub oDev_IncommingData(Data As List(Of Byte)) Handles oDev.IncommingData
        If Client Is Nothing Then Exit Sub
        If Client.Connected = False Then Exit Sub
        ' The remote side may have dropped the connection since; the write then fails here, on
        ' the device's receiving thread.
        Try
            NetWriter.Write(Data.ToArray())
            UploadedBytes += Data.Count
        Catch ex As Exception
            Globals.Log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completion callback of the read chain that Connect starts. Each call starts the next read,
    ''' and a zero-byte read, meaning the server closed the connection, ends the chain.
    ''' </summary>
    Public Sub OnServerIncommingData(ByVal Result As System.IAsyncResult)
        Dim NumberBytesReceived As Integer
        Try
            NumberBytesReceived = NetStream.EndRead(Result)
            If NumberBytesReceived > 0 Then
                Dim Texto As String = Text.Encoding.ASCII.GetString(buffer, 0, NumberBytesReceived)
                ' Until an ID is known, incoming data is searched for the board ID and not
                ' forwarded: "BOARDID=12345" yields "12345", the five characters after the first
                ' '='. If fewer than five follow, Substring throws and the chain ends after
                ' logging.
                If ID Is Nothing Then
                    If Texto.Contains("BOARDID=") Then
                        ID = Texto.Substring(Texto.IndexOf("=") + 1, 5)
                    End If
                Else
                    ' Later data goes to the device only while it is connected; otherwise it is
                    ' discarded, but reading continues.
                    If oDev IsNot Nothing AndAlso oDev.IsConnected Then
                        oDev.Write(buffer.Take(NumberBytesReceived).ToArray)
                        DownloadedBytes += NumberBytesReceived
                    End If

                End If
                NetStream.BeginRead(buffer, 0, BUFFER_SIZE, AddressOf OnServerIncommingData, Me)
            Else
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors, including reads on a stream that Close has shut, are logged and end the read
            ' chain.
            Globals.Log.Error(ex.Message)
        End Try
    End Sub
    Public Sub Close()
        If Client Is Nothing Then Exit Sub
        ' A connection once opened is closed even after the remote side dropped it.
        If NetStream Is Nothing Then Exit Sub
        ' Closes the device too, so the bridge owns the device after SetDevice.
        oDev.Close()
        Client.Close()
    End Sub
    Public Async Function Connect() As Task
        Try

            ' Each call creates a new client and races the connect attempt against a one-second
            ' delay.
            Client = New TcpClient
            Dim ConnectTask As Task = Client.ConnectAsync(Ip, Port)
            Dim DelayTask As Task = Task.Delay(1000)
            Dim FirstDone As Task = Await Task.WhenAny(ConnectTask, DelayTask)
            ' On timeout the client is closed and NetStream is not set, so no data flows and Close
            ' returns early.
            If FirstDone.Equals(DelayTask) Then
                Globals.Log.Error("Timeout Connection")
                Client.Close()
                Exit Function
            End If
            ' A refused connection ends the connect task with its SocketException here.
            Await ConnectTask
            Globals.Log.Info("Socket Connected")
            NetStream = Client.GetStream
            NetWriter = New IO.BinaryWriter(NetStream)
            NetStream.BeginRead(buffer, 0, BUFFER_SIZE, AddressOf OnServerIncommingData, Me)
        Catch ex As SocketException
            'UnConnected
        End Try
    End Function
End Class
