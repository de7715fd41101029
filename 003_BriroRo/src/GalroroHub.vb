Imports Microsoft.AspNetCore.SignalR
Imports Microsoft.Extensions.Primitives

#Region "Hub"
''' <summary>
''' SignalR hub that broadcasts Balancer and Connector objects to all connected clients as
''' "BalancerChanges" and "ConnectorChanges" events, and adds each new connection to a group named
''' by its "token" query value.
''' </summary>
Public Class GalroroHub
    Inherits Hub

    Public Async Function PublishBalancer(ByVal balancer As Balancer) As Task
        Await Clients.All.SendAsync("BalancerChanges", balancer)
    End Function

    Public Async Sub PublishConnector(ByVal connector As Connector)
        Await Clients.All.SendAsync("ConnectorChanges", connector)
    End Sub

    Public Overrides Async Function OnConnectedAsync() As Task
        Dim token As StringValues = Context.GetHttpContext.Request.Query("token")
        ' A missing or empty token sends the connection to the "default" group, while ?token=abc
        ' joins it to the group "abc".
        Dim groupname As String = If(Not String.IsNullOrEmpty(token.ToString), token.ToString, "default")
        Await Groups.AddToGroupAsync(Context.ConnectionId, groupname)
        Await MyBase.OnConnectedAsync()
    End Function

    Public Overrides Async Function OnDisconnectedAsync(exception As Exception) As Task
        Await Groups.RemoveFromGroupAsync(Context.ConnectionId, "SignalR Users")
        Await MyBase.OnDisconnectedAsync(exception)
    End Function
End Class
#End Region
