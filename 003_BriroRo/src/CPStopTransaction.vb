' Decodes a binary stop-transaction frame into a StopTransactionRequest for JSON and answers with
' a fixed two-byte reply. The data-taking constructor makes empty Request and Response objects and
' then runs DecodeBin. ConnectorId is decoded but kept out of the JSON by JsonIgnore.
' TransactionData is never filled here, so its null value keeps it out of the output.
Imports System.Collections.Generic
Imports System.IO
Imports Newtonsoft.Json

Public Class CPStopTransaction

  Implements IOCPPCommand

  Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.STOP_TRANSACTION
    End Get
  End Property

  Property TicketId() As String Implements IOCPPCommand.TicketId

  Property Request As StopTransactionRequest

  Property Response As StopTransactionResponse

  Sub New()
    Me.Request = New StopTransactionRequest()
    Me.Response = New StopTransactionResponse()
  End Sub

  Sub New(ByVal Data As List(Of Byte))
    Me.Request = New StopTransactionRequest()
    Me.Response = New StopTransactionResponse()
    Me.DecodeBin(Data)
  End Sub

  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Using MemStream As New MemoryStream
      Dim BinStreamWriter As New BinaryWriter(MemStream)
      ' The reply holds only header 11 and the command code. Response.IdTagInfo is not encoded.
      BinStreamWriter.Write(CType(11, Byte))
      BinStreamWriter.Write(CType(Me.OCPPCommand, Byte))
      BinStreamWriter.Close()
      Return MemStream.ToArray.ToList
    End Using
  End Function

  Public Function DecodeBin(ByVal Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Using MemStream As New MemoryStream(Data.ToArray)
      Dim BinStreamReader As New BinaryReader(MemStream)
      ' Three bytes are skipped, the connector is at offset 3 and the timestamp at offsets 4-10.
      ' The whole frame needs 40 bytes when the tag is single-byte text.
      BinStreamReader.ReadByte()
      BinStreamReader.ReadByte()
      BinStreamReader.ReadByte()
      Me.Request.ConnectorId = BinStreamReader.ReadByte()

      Dim Year As UInt16 = BinStreamReader.ReadUInt16
      Dim Month As Byte = BinStreamReader.ReadByte
      Dim Day As Byte = BinStreamReader.ReadByte
      Dim Hour As Byte = BinStreamReader.ReadByte
      Dim Minute As Byte = BinStreamReader.ReadByte
      Dim Second As Byte = BinStreamReader.ReadByte
      Me.Request.Timestamp = New DateTime(Year, Month, Day, Hour, Minute, Second, DateTimeKind.Utc)

      ' Offsets 11-14 hold the transaction id, and CInt throws OverflowException for values above
      ' 2147483647. Offsets 15-18 hold the four-byte meter reading.
      Me.Request.TransactionId = CInt(BinStreamReader.ReadUInt32)
      Me.Request.MeterStop = BinStreamReader.ReadUInt32
      ' Offset 19 holds the reason's position, for example 3 gives Local and 10 gives
      ' DeAuthorized. Because the reason is always assigned, it always appears in the JSON.
      Me.Request.Reason = CType(BinStreamReader.ReadByte, StopTransactionRequest.STOP_REASONS)
      ' Reads 20 characters from offset 20 and strips the NUL padding. A tag made only of NULs
      ' still yields a string, so idTag is still written.
      Me.Request.IdTag = New String(BinStreamReader.ReadChars(20)).Replace(vbNullChar, "")
      BinStreamReader.Close()
    End Using

    Return True
  End Function

  Public Class StopTransactionRequest

    <JsonProperty("idTag", NullValueHandling:=NullValueHandling.Ignore)>
    Property IdTag As String

    <JsonProperty("meterStop")>
    Property MeterStop As UInt32

    <JsonProperty("timestamp")>
    Property Timestamp As DateTime

    <JsonProperty("transactionId")>
    Property TransactionId As Int32

    <JsonProperty("reason", NullValueHandling:=NullValueHandling.Ignore), JsonConverter(GetType(Converters.StringEnumConverter))>
    Property Reason As STOP_REASONS?

    <JsonProperty("transactionData", NullValueHandling:=NullValueHandling.Ignore)>
    Property TransactionData As List(Of CPMeterValueSample)

    <JsonIgnore>
    Property ConnectorId As Byte

    ''' <summary>
    ''' Declaration order sets the byte values, from EmergencyStop at 0 to DeAuthorized at 10.
    ''' </summary>
    Public Enum STOP_REASONS As Byte
      EmergencyStop
      EVDisconnected
      HardReset
      Local
      Other
      PowerLoss
      Reboot
      Remote
      SoftReset
      UnlockCommand
      DeAuthorized
    End Enum

  End Class

  Public Class StopTransactionResponse

    <JsonProperty("idTagInfo", NullValueHandling:=NullValueHandling.Ignore)>
    Property IdTagInfo As CPIdTagInfo

  End Class

End Class
