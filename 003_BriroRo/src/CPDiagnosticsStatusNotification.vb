' Models DiagnosticsStatusNotification for JSON only: the request carries a status written by
' name, and the response is empty. The binary methods do no work, since EncodeBin returns Nothing
' and DecodeBin returns True without reading. An object built from bytes therefore keeps Status at
' its default, Idle.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class CPDiagnosticsStatusNotification
  Implements IOCPPCommand

#Region "Properties"
  Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.DIAGNOSTIC_STATUS
    End Get
  End Property
  Property TicketId As String Implements IOCPPCommand.TicketId
  Property Request As New DiagnosticsStatusNotificationRequest
  Property Response As New DiagnosticsStatusNotificationResponse
#End Region

#Region "Subclasses"

  Public Enum DIAGNOSTICS_STATUS_CODES As Byte
    Idle
    Uploaded
    UploadFailed
    Uploading
  End Enum

  ''' <summary>
  ''' Has no members, so it serializes as an empty JSON object.
  ''' </summary>
  Public Class DiagnosticsStatusNotificationResponse
  End Class

  Public Class DiagnosticsStatusNotificationRequest

    <JsonConverter(GetType(StringEnumConverter))>
    <JsonProperty("status")>
    Property Status As DIAGNOSTICS_STATUS_CODES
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
