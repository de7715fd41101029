' Plain data holder pairing an IP string with two power figures.
Imports MasterSlaveInterface.GalroroStatus

Public Class GalroroParameters
    Public Property Ip As String
    Public Property NominalPower As Single
    Public Property UnusedPower As Single
End Class
