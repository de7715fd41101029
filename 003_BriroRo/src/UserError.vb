' Describes one user-facing error: its owner key, code, severity, text and creation time.
' Descriptions supplies the default text for each code.
Imports System.ComponentModel.DataAnnotations

Public Class UserError

    Public Enum ERROR_CODES
        NO_ERROR
        NO_RS485_CHARGE_POINT
        NO_RS485_ENERGY_ANALYZER
        NO_OCPPSEVER_COMMUNICATION
        NO_INTERNAL_COMMUNICATION
        DUPLICATE_RS485_ADDRESS
        NO_COMMUNICATION_EMSLAVE
        NO_COMMUNICATION_EMMASTER
        BAD_EM_FLAG
        NO_TCP_ENERGY_ANALYZER
    End Enum

    Public Enum ERROR_LEVELS
        [ERROR] = 0
        WARNING = 1
    End Enum

    ''' <summary>
    ''' Indexed by the integer value of ERROR_CODES, so its ten entries must stay in the same order
    ''' as the enum members.
    ''' </summary>
    Public Shared Descriptions As New List(Of String) From {
    "No Error",
    "RS485 Charge point communicacion failed. Timeout.",
    "RS485 Energy meter communicacion failed. Timeout.",
    "OCPP Server communicacion failed. Review URL and internet connection.",
    "Internal communication with STM failed",
    "RS485 Address is duplicated. Review charge points setup and restart the system.",
    "No Communication with Slave Electron Manager",
    "No Communication with Master Electron Manager",
    "Possible bad configuration of Electron Manager Setting at Charge Point",
    "TCP Energy meter communicacion failed. Timeout."
    }

    <Display(Name:="Owner")>
    Public Property Owner As String

    Public Property Code As ERROR_CODES

    Public Property Description As String
    Public Property Level As ERROR_LEVELS


    ''' <summary>
    ''' Shown as day/month/year with a 24-hour clock and seconds.
    ''' </summary>
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:dd/MM/yyyy HH:mm:ss}")>
    Public Property Timestamp As Date

End Class
