''' <summary>
''' Balancer settings, set from the configuration section BalancerTunning before the
''' installations load.
''' </summary>
Public Class BalancerTunning
    Public Shared ResetCycleMinutes As Integer
    Public Shared PollingCycleMinutes As Integer
    ''' <summary>A count of polling cycles</summary>
    Public Shared ResyncroCycleMinutes As Integer
    Public Shared TokenCycleMinutes As Integer
    Public Shared GenerateReport As Boolean
    Public Shared SimulateBuildingPower As Boolean
    Public Shared HisteresisSPL As Single
End Class
