' Holds one charge point's configuration as plain settable properties with no logic: identity,
' network address, protocol, server address, vendor data, polling interval, current limit,
' firmware and enabled flag; the Display attributes supply the labels shown for three of them.
Imports System.ComponentModel.DataAnnotations

Public Class ChargePointSetup


    ''' <summary>
    ''' Byte limits Id to the range 0 to 255.
    ''' </summary>
    Public Property Id As Byte
    Public Property BoxId As String
    Public Property Address As Integer
    Public Property IpAddress As String
    Public Property Channel As Integer
    Public Property InstallationId As Integer
    Public Property ConnectorsNumber As Integer
    Public Property Protocol As IProtocol.PROTOCOLS
    Public Property ServerURI As String

    <Display(Name:="Vendor Name")>
    Public Property VendorName As String
    <Display(Name:="Vendor Model")>
    Public Property VendorModel As String
    <Display(Name:="Polling Interval")>
    Public Property PollingInterval As Integer
    Public Property MaxBoxCurrent As Integer
    Public Property FirmwareVersion As String
    Public Property Enabled As Boolean

End Class
