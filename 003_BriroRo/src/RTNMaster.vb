' Plain data holders for a balancer snapshot: its power figures, its connectors with their charge
' session and connection states, and the readings of its building and solar meters. They carry no
' logic beyond turning enum values into text.
Imports System.ComponentModel.DataAnnotations
Imports DS = DataStore
Public Class RTNBalancer

    Public Property Setup As BalancerSetup

    Public Property SolarPower As Single

    Public Property BuildingPower As Single

    Public Property AvailablePower As Single

    Public Property BalanceablePower As Single

    Public Property RealSuppliedPower As Single

    Public Property GrantedPower As Single

    Public Property UnmanagedPower As Single

    Public Property CanBalance As Boolean

    ''' <summary>
    ''' Created empty, so a new balancer never has a Nothing connector list.
    ''' </summary>
    Public Property Connectors As New List(Of RTNConnector)

    ''' <summary>
    ''' Both meter readings are created up front, so callers can set their fields without a null
    ''' check.
    ''' </summary>
    Public Property BuildingMeterState As New RTNEnergyAnalyzer

    Public Property SolarMeterState As New RTNEnergyAnalyzer

End Class

Public Class RTNConnector
    Public Property Setup As ConnectorSetup

    Public Property Status As ToolTypes.CURRENT_STATUS

    ''' <summary>
    ''' Returns the enum member's name, or its number as text when the value matches no named
    ''' member.
    ''' </summary>
    Public ReadOnly Property StatusDescription As String
        Get
            Return Status.ToString
        End Get
    End Property
    Public Property ErrorCode As ToolTypes.STATUS_ERROR_CODES

    Public ReadOnly Property ErrorCodeDescription As String
        Get
            Return ErrorCode.ToString
        End Get
    End Property

    ' energy sent to the car
    <Display(Name:="Energy  (Wh)")>
    Public Property Energy As Integer

    ' Instant power
    <Display(Name:="Instant Power (W)")>
    Public Property InstantPower As Integer

    ' Initial time of the charge
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:dd/MM/yyyy HH:mm:ss}")>
    Public Property ChargingFrom As Date?

    ' Final time of the charge
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:dd/MM/yyyy HH:mm:ss}")>
    Public Property ChargingEnd As Date?

    Public Property TransactionId As Integer
    Public Property Tag As String
    ''' <summary>
    ''' Each connector gets its own bucket instance.
    ''' </summary>
    Public Property EnergyBucket As New EnergyBucket

    ' Connector is charging
    Public Property IsCharging As Boolean

    ' Connector has token of the balancer
    Public Property HasToken As Boolean

    ''' <summary>
    ''' NONE is the first member, so a new connector starts with OCPPServerConnection set to NONE.
    ''' </summary>
    Public Enum OCPP_SERVER_CONNECTION
        NONE
        DISCONNECTED
        CONNECTED
    End Enum

    Public Property OCPPServerConnection As OCPP_SERVER_CONNECTION

    Public Property BusConnection As ChargePoint.BUS_CONNECTION_STATE
End Class

''' <summary>
''' One meter reading: its phase setting, current, and whether the meter is present or has timed
''' out.
''' </summary>
Public Class RTNEnergyAnalyzer
    Public Property Phase As IInstallation.PHASES
    Public Property Current As Single
    Public Property IsTimeout As Boolean
    Public Property IsPresent As Boolean
End Class
