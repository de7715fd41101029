' Models FirmwareStatusNotification for JSON only: the request holds a status written by name
' through StringEnumConverter, and the response is empty. EncodeBin returns Nothing and DecodeBin
' returns True without reading, so an object built from bytes leaves Status at 0.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class CPFirmwareStatusNotification
  Implements IOCPPCommand

#Region "Properties"
  Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.FIRMWARE_STATUS
    End Get
  End Property
  Property TicketId As String Implements IOCPPCommand.TicketId
  Property Request As New FirmwareStatusNotificationRequest
  Property Response As New FirmwareStatusNotificationResponse
#End Region

#Region "Subclasses"

  ''' <summary>
  ''' Members take their values in declaration order, so the default 0 is Downloaded, not Idle.
  ''' </summary>
  Public Enum FIRMWARE_STATUS_CODES As Byte
    Downloaded
    DownloadFailed
    Downloading
    Idle
    InstallationFailed
    Installing
    Installed
  End Enum

  Public Class FirmwareStatusNotificationResponse
  End Class

  Public Class FirmwareStatusNotificationRequest

    <JsonConverter(GetType(StringEnumConverter))>
    <JsonProperty("status")>
    Property Status As FIRMWARE_STATUS_CODES
  End Class

#End Region

#Region "Constructors"
  Public Sub New()

  End Sub

  Public Sub New(Data As List(Of Byte))
    Me.DecodeBin(Data)
  End Sub
#End Region

  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Return Nothing
  End Function

  Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Return True
  End Function


End Class
