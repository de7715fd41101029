''' <summary>
''' Settings of one installation: name, power limits, connection and power factor bounds for a
''' master, then address, mask and gateway for a slave.
''' </summary>
Public Class InstallationSetup

  'If master
  Property InstallationId As Integer
  Property Name As String
  Property Power As Integer
  Property LimitPower As Integer
  Property MinFixedPower As Integer
  Property Connection As IInstallation.CONNECTIONS
  Property MaxPowerFactor As Single
  Property MinPowerFactor As Single

  'If slave
  Property Ip As String
  Property NetWorkMask As String
  Property Gateway As String

End Class
