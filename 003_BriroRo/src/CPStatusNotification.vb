' Decodes a binary status-notification frame into a StatusNotificationRequest and produces a fixed
' two-byte reply. The data-taking constructor prepares empty Request and Response objects, and
' DecodeBin then fills the connector, timestamp, error code and status. The enum properties use
' StringEnumConverter, so the JSON holds member names rather than numbers. Decoding leaves the
' optional string fields unset, and their null handling drops them from the output.
Imports System.Collections.Generic
Imports System.IO
Imports Newtonsoft.Json

Public Class CPStatusNotification

  Implements IOCPPCommand

  Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.STATUS_NOTIFICATION
    End Get
  End Property

  Property TicketId() As String Implements IOCPPCommand.TicketId

  Property Request As StatusNotificationRequest

  Property Response As StatusNotificationResponse

  Sub New()
    Me.Request = New StatusNotificationRequest()
    Me.Response = New StatusNotificationResponse()
  End Sub

  Sub New(ByVal Data As List(Of Byte))
    Me.Request = New StatusNotificationRequest()
    Me.Response = New StatusNotificationResponse()
    Me.DecodeBin(Data)
  End Sub

  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Using memStream As New MemoryStream
      Dim binStreamWriter As New BinaryWriter(memStream)
      ' The reply is header 11 plus the command code, with nothing taken from Response.
      binStreamWriter.Write(CType(11, Byte))
      binStreamWriter.Write(CType(Me.OCPPCommand, Byte))
      binStreamWriter.Close()
      Return memStream.ToArray.ToList
    End Using
  End Function

  Public Function DecodeBin(ByVal Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Using MemStream As New MemoryStream(Data.ToArray)
      Dim binStreamReader As New BinaryReader(MemStream)
      ' Skips three leading bytes. The connector is at offset 3 and the timestamp fields at
      ' offsets 4-10, so a complete frame is 13 bytes.
      binStreamReader.ReadByte()
      binStreamReader.ReadByte()
      binStreamReader.ReadByte()
      Me.Request.ConnectorId = binStreamReader.ReadByte

      Dim Year As UInt16 = binStreamReader.ReadUInt16
      Dim Month As Byte = binStreamReader.ReadByte
      Dim Day As Byte = binStreamReader.ReadByte
      Dim Hour As Byte = binStreamReader.ReadByte
      Dim Minute As Byte = binStreamReader.ReadByte
      Dim Second As Byte = binStreamReader.ReadByte
      Me.Request.Timestamp = New DateTime(Year, Month, Day, Hour, Minute, Second, DateTimeKind.Utc)

      ' Offset 11 holds the error code and offset 12 the status, each taken as the enum's
      ' zero-based position. For example, error byte 6 gives NoError and status byte 2 gives
      ' Charging. A byte past the last member is kept as a bare number.
      Me.Request.ErrorCode = CType(binStreamReader.ReadByte, StatusNotificationRequest.STATUS_ERROR_CODES)
      Me.Request.Status = CType(binStreamReader.ReadByte, StatusNotificationRequest.CURRENT_STATUS)
      binStreamReader.Close()
    End Using

    Return True
  End Function

  Public Class StatusNotificationRequest

    <JsonProperty("connectorId")>
    Property ConnectorId As Byte

    <JsonProperty("errorCode"), JsonConverter(GetType(Converters.StringEnumConverter))>
    Property ErrorCode As STATUS_ERROR_CODES

    <JsonProperty("info", NullValueHandling:=NullValueHandling.Ignore)>
    Property Info As String

    <JsonProperty("status"), JsonConverter(GetType(Converters.StringEnumConverter))>
    Property Status As CURRENT_STATUS

    ''' <summary>
    ''' The timestamp is nullable and ignored when null, though DecodeBin always sets it.
    ''' </summary>
    <JsonProperty("timestamp", NullValueHandling:=NullValueHandling.Ignore)>
    Property Timestamp As DateTime?

    <JsonProperty("vendorId", NullValueHandling:=NullValueHandling.Ignore)>
    Property VendorId As String

    <JsonProperty("vendorErrorCode", NullValueHandling:=NullValueHandling.Ignore)>
    Property VendorErrorCode As String

    ''' <summary>
    ''' Member order fixes the wire value, from Available at 0 to Faulted at 8, so reordering the
    ''' members changes what DecodeBin produces.
    ''' </summary>
    Public Enum CURRENT_STATUS As Byte
      Available
      Preparing
      Charging
      SuspendedEVSE
      SuspendedEV
      Finishing
      Reserved
      Unavailable
      Faulted
    End Enum

    ''' <summary>
    ''' Wire values follow this order, from ConnectorLockFailure at 0 to WeakSignal at 15. Inserting
    ''' a member shifts every later code.
    ''' </summary>
    Public Enum STATUS_ERROR_CODES As Byte
      ConnectorLockFailure
      EVCommunicationError
      GroundFailure
      HighTemperature
      InternalError
      LocalListConflict
      NoError
      OtherError
      OverCurrentFailure
      OverVoltage
      PowerMeterFailure
      PowerSwitchFailure
      ReaderFailure
      ResetFailure
      UnderVoltage
      WeakSignal
    End Enum

  End Class

  Public Class StatusNotificationResponse
  End Class

End Class
