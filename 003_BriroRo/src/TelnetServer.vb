Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Accepts telnet connections on one address and port and keeps each accepted socket, wrapped in
''' a TelnetClient, in Clients until that client reports it has closed.
''' </summary>
Public Class TelnetServer

  Private _EndPoint As String
  Public Property EndPoint() As String
    Get
      Return _EndPoint
    End Get
    Set(ByVal value As String)
      _EndPoint = value
    End Set
  End Property

  Private _Port As Integer
  Public Property Port() As Integer
    Get
      Return _Port
    End Get
    Set(ByVal value As Integer)
      _Port = value
    End Set
  End Property

  Dim Listener As TcpListener
  Dim EndService As Boolean = False
  Private Shared EvConnected As New ManualResetEvent(False)

  Public Clients As New List(Of TelnetClient)

  Public Event OnNewClientConnected(Sender As TelnetServer, Client As TelnetClient)
  Public Event OnNewClientDisconnected(Sender As TelnetServer, Client As TelnetClient)

  Public Sub Start()
    ' EndPoint must be a literal IP address, because IPAddress.Parse does not resolve
    ' host names. This runs before the task, so a bad address or a port in use is raised to
    ' the caller of Start.
    Dim _EndPoint As IPAddress = IPAddress.Parse(EndPoint)
    Listener = New TcpListener(_EndPoint, Port)
    Listener.Start()
    EndService = False
    Log.Info($"Telnet Server is Running at {_EndPoint.ToString()}:{Port}...")
    Dim ServerTask As New Task(
      Sub()
              ' Only one accept is pending at a time. The loop blocks on EvConnected until
              ' OnAcceptSocket has registered and started the client, then begins the next
              ' accept.
              While EndService = False
                EvConnected.Reset()
                Listener.BeginAcceptSocket(AddressOf OnAcceptSocket, Listener)
                EvConnected.WaitOne()
              End While
            End Sub
            )
    ServerTask.Start()

  End Sub

  Public Sub [Stop]()
    EndService = True
    Listener?.Stop()
    For Each Client In Clients.ToList()                   'A stopped client removes itself from Clients
      Client.Stop()
    Next
  End Sub

  Private Sub OnAcceptSocket(ar As IAsyncResult)
    Try
      Dim AcceptedSocket As Socket = CType(ar.AsyncState, TcpListener).EndAcceptSocket(ar)

      Dim NewClient As New TelnetClient
      NewClient.Channel = AcceptedSocket
      AddHandler NewClient.OnSocketClosed, AddressOf ClientClosed
      Clients.Add(NewClient)
      RaiseEvent OnNewClientConnected(Me, NewClient)

      Trace.TraceInformation($"{EndPoint} Connected Clients {Clients.Count}")
      NewClient.Start()
    Catch ex As Exception
      If Not EndService Then Log.Error($"Telnet client not started. Cause {ex.Message}")
    Finally
      ' Set only after the client is added and started, or has failed, which lets the accept
      ' loop post the next accept (or end after Stop).
      EvConnected.Set()
    End Try
  End Sub

  Public Sub ClientClosed(Sender As TelnetClient)
    ' Raised before removal, so handlers still find the client in Clients.
    RaiseEvent OnNewClientDisconnected(Me, Sender)
    Clients.Remove(Sender)
    Trace.TraceInformation($"{EndPoint} Connected Clients {Clients.Count}")
  End Sub

  ''' <summary>
  ''' Creates a separate TelnetServer, stores it in DorrerixTelnetSrv, hooks connect and
  ''' disconnect logging and starts it on Ip and Port (13000 by default).
  ''' </summary>
  Public Sub Start(Ip As String, Optional Port As Integer = 13000)
    DorrerixTelnetSrv = New TelnetServer
    AddHandler DorrerixTelnetSrv.OnNewClientConnected, AddressOf OnClientConnected
    AddHandler DorrerixTelnetSrv.OnNewClientDisconnected, AddressOf OnClientDisconnected
    DorrerixTelnetSrv.EndPoint = Ip
    DorrerixTelnetSrv.Port = Port
    Try
      DorrerixTelnetSrv.Start()
    Catch ex As Exception
      Log.Error($"Error on server initialization. Cause {ex.Message}")
    End Try
  End Sub

  Public Shared Sub OnClientConnected(Sender As TelnetServer, Client As TelnetClient)
    Log.Info($"New Client {Client.Id} Connected")
  End Sub

  Public Shared Sub OnClientDisconnected(Sender As TelnetServer, Client As TelnetClient)
    Log.Info($"Client {Client.Id} Disconnected")
  End Sub

  ''' <summary>
  ''' A server is created only when DbIp exactly matches an address from
  ''' LinuxManager.GetIPAddress. Only the first match is used, and no match starts nothing.
  ''' </summary>
  Public Shared Sub CreateServers(DbIp As String, Port As Integer)
    Try
      Dim List As List(Of Net.IPAddress) = LinuxManager.GetIPAddress()
      For Each adapter In List
        If adapter.ToString() = DbIp Then
          UserTelnetSrv = New TelnetServer
          UserTelnetSrv.Start(adapter.ToString(), Port)
          Exit For
        End If
      Next
    Catch ex As Exception
      Log.Error($"Can't create telnet server. Cause: {ex.Message}")
      Log.Error(ex)
    End Try
  End Sub
End Class
