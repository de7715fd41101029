''' <summary>
''' Holds one analyzer's configuration with Type, Protocol and Connection already parsed into enums.
''' CGE300 fills it in and reads it.
''' </summary>
Public Class EnergyAnalyzerSetup

    Public Property Id As Integer
    Public Property Name As String
    Public Property Type As IEnergyAnalyzer.MODELS
    Public Property InstallationId As Integer
    Public Property Channel As Integer
    Public Property Address As Integer
    Public Property IpAddress As String
    Public Property PollingInterval As Integer
    Public Property Protocol As IProtocol.PROTOCOLS
    Public Property Connection As IInstallation.CONNECTIONS

End Class
