' Turns installation objects into SignalR messages for dashboard clients. Balancers and connectors
' are first mapped onto RTN types, then meter presence and OCPP link state are filled in by hand,
' while galroro, master installation and meter objects are sent as they are. Most messages go to
' all clients, but one connector variant targets only the group named by the connector's setup Id.
' PublishBalancers sends nothing itself and only asks the current installation's balancers to
' refresh power.
Imports System.Threading.Tasks
Imports Microsoft.AspNetCore.SignalR
''' <summary>
''' Pushes installation state to dashboards through the GalroroHub context.
''' </summary>
Public Class Notifier
    Private ReadOnly _context As IHubContext(Of GalroroHub)

    Sub New(ByVal context As IHubContext(Of GalroroHub))
        _context = context
    End Sub

    'Il faut convertir les connecteurs en rtnconnectors avant d'envoyer.
    Async Function PublishBalancer(ByVal balancer As Balancer) As Task
        Dim rtnbal As New RTNBalancer
        Mapping.Mapper.Map(balancer, rtnbal)
        ' Connectors from every balanced point are flattened into one list on rtnbal, ordered by
        ' balanced point and then by connector.
        For Each bp In balancer.BalancedPoints
            For Each conn In bp.Connectors
                Dim rtnconn As New RTNConnector
                Mapping.Mapper.Map(conn, rtnconn)
                rtnbal.Connectors.Add(rtnconn)
            Next 'Connectors
        Next 'BP
        ' A new analyzer state is always attached, so clients get IsPresent False instead of a
        ' missing object when there is no SPL or no building meter. Current and Phase are set only
        ' when the meter is present.
        rtnbal.BuildingMeterState = New RTNEnergyAnalyzer
        If balancer.SPL IsNot Nothing AndAlso balancer.SPL.BuildingMeter IsNot Nothing Then
            rtnbal.BuildingMeterState.IsPresent = True
            rtnbal.BuildingMeterState.IsTimeout = balancer.SPL.IsTimeout
            rtnbal.BuildingMeterState.Current = balancer.BuildingPower
            rtnbal.BuildingMeterState.Phase = balancer.Setup.ConnectedToPhase
        Else
            rtnbal.BuildingMeterState.IsPresent = False
        End If
        ' Same pattern as the building meter, but uses IsSolarTimeout and SolarPower. Both meters
        ' report the balancer's Setup.ConnectedToPhase as their phase.
        rtnbal.SolarMeterState = New RTNEnergyAnalyzer
        If balancer.SPL IsNot Nothing AndAlso balancer.SPL.SolarMeter IsNot Nothing Then
            rtnbal.SolarMeterState.IsPresent = True
            rtnbal.SolarMeterState.IsTimeout = balancer.SPL.IsSolarTimeout
            rtnbal.SolarMeterState.Current = balancer.SolarPower
            rtnbal.SolarMeterState.Phase = balancer.Setup.ConnectedToPhase
        Else
            rtnbal.SolarMeterState.IsPresent = False
        End If
        Await _context.Clients.All.SendAsync("BalancerChanges", rtnbal)
    End Function
    Async Function PublishBalancers(ByVal connector As Connector) As Task
      ' The balancer on the connector's own phase is always refreshed. For a TRIPHASIC connector,
      ' the PHASE1, PHASE2 and PHASE3 balancers are refreshed as well, giving four calls in all.
      Await InstallationsManager.Installations(InstallationsManager.CurrentInstallation).Balancers(connector.ConnectedToPhase).UpdatePower()
      If connector.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then
        Await InstallationsManager.Installations(InstallationsManager.CurrentInstallation).Balancers(IInstallation.PHASES.PHASE1).UpdatePower()
        Await InstallationsManager.Installations(InstallationsManager.CurrentInstallation).Balancers(IInstallation.PHASES.PHASE2).UpdatePower()
        Await InstallationsManager.Installations(InstallationsManager.CurrentInstallation).Balancers(IInstallation.PHASES.PHASE3).UpdatePower()
      End If

    End Function

    Async Function PublishConnectorStatus(ByVal connector As Connector, ByVal busConnection As ChargePoint.BUS_CONNECTION_STATE, ByVal OCPPProvider As OCPPProviderClient) As Task
      Dim rtnconnector As New RTNConnector
      Mapping.Mapper.Map(connector, rtnconnector)
      ' A provider with URI "" counts the same as no provider and gives NONE. Otherwise
      ' IsConnected picks between CONNECTED and DISCONNECTED.
      If OCPPProvider Is Nothing OrElse OCPPProvider.URI = "" Then
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.NONE
      ElseIf OCPPProvider.IsConnected Then
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.CONNECTED
      Else
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.DISCONNECTED
      End If
      rtnconnector.BusConnection = busConnection
      ' Only clients in the group keyed by this connector's setup Id receive this status.
      Await _context.Clients.Group(connector.Setup.Id).SendAsync("ConnectorStatusChanges", rtnconnector)

    End Function
    ''' <summary>
    ''' Builds the same message as PublishConnectorStatus but broadcasts it to every client under
    ''' the same event name.
    ''' </summary>
    Async Function PublishConnectorsStatus(ByVal connector As Connector, ByVal busConnection As ChargePoint.BUS_CONNECTION_STATE, ByVal OCPPProvider As OCPPProviderClient) As Task
      Dim rtnconnector As New RTNConnector
      Mapping.Mapper.Map(connector, rtnconnector)
      If OCPPProvider Is Nothing OrElse OCPPProvider.URI = "" Then
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.NONE
      ElseIf OCPPProvider.IsConnected Then
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.CONNECTED
      Else
        rtnconnector.OCPPServerConnection = RTNConnector.OCPP_SERVER_CONNECTION.DISCONNECTED
      End If
      rtnconnector.BusConnection = busConnection
      Await _context.Clients.All.SendAsync("ConnectorStatusChanges", rtnconnector)

    End Function
    Async Function PublishGalrorosStatus(ByVal galroro As GalroroSlave) As Task
      ' The GalroroSlave object is serialized directly, without mapping to a transfer type.
      Await _context.Clients.All.SendAsync("GalrorosStatusChanges", galroro)
    End Function
    Async Function PublishMasterInstallationStatus(ByVal masterInst As MasterInstallation) As Task
      Await _context.Clients.All.SendAsync("MasterInstallationChanges", masterInst)
    End Function

    Async Function PublishMeter(ByVal meter As CGE300) As Task
      Await _context.Clients.All.SendAsync("MeterChanges", meter)
    End Function

  End Class
