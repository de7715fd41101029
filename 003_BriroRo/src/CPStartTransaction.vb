' Decodes a binary start-transaction frame into a StartTransactionRequest for JSON, and encodes
' the reply from StartTransactionResponse back into bytes. The data-taking constructor creates
' empty Request and Response objects and then runs DecodeBin. Neither constructor creates
' Response.IdTagInfo, so it must be assigned before EncodeBin is called.
Imports System.Collections.Generic
Imports System.IO
Imports Newtonsoft.Json

Public Class CPStartTransaction

  Implements IOCPPCommand

  Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.START_TRANSACTION
    End Get
  End Property

  Property TicketId() As String Implements IOCPPCommand.TicketId

  Property Request As StartTransactionRequest

  Property Response As StartTransactionResponse

  Sub New()
    Me.Request = New StartTransactionRequest()
    Me.Response = New StartTransactionResponse()
  End Sub

  Sub New(ByVal Data As List(Of Byte))
    Me.Request = New StartTransactionRequest()
    Me.Response = New StartTransactionResponse()
    Me.DecodeBin(Data)
  End Sub

  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Using MemStream As New MemoryStream
      Dim BinStreamWriter As New BinaryWriter(MemStream)
      BinStreamWriter.Write(CType(11, Byte))
      BinStreamWriter.Write(CType(Me.OCPPCommand, Byte))

      ' After the 11 and command bytes come TransactionId as four little-endian bytes and then the
      ' status as one byte, six bytes in total.
      BinStreamWriter.Write(Me.Response.TransactionId)
      BinStreamWriter.Write(CType(Me.Response.IdTagInfo.Status, Byte))
      BinStreamWriter.Close()
      Return MemStream.ToArray.ToList
    End Using
  End Function

  Public Function DecodeBin(ByVal Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Using MemStream As New MemoryStream(Data.ToArray)
      Dim BinStreamReader As New BinaryReader(MemStream)
      ' The layout starts as in the other commands: three skipped bytes, the connector at offset
      ' 3, and the timestamp at offsets 4-10.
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

      ' The reservation id is at offsets 11-12. A zero reservation becomes Nothing, so the JSON
      ' leaves out reservationId.
      Me.Request.ReservationId = BinStreamReader.ReadUInt16
      If (Me.Request.ReservationId = 0) Then
        Me.Request.ReservationId = Nothing
      End If
      ' MeterStart comes only from the two bytes at offsets 13-14, so it never exceeds 65535 here.
      Me.Request.MeterStart = BinStreamReader.ReadUInt16
      ' Reads 20 characters using the reader's default UTF-8 decoding and drops NUL padding. For
      ' example, "ABC" followed by 17 zero bytes gives "ABC".
      Me.Request.IdTag = New String(BinStreamReader.ReadChars(20)).Replace(vbNullChar, "")
      BinStreamReader.Close()
    End Using

    Return True
  End Function

  Public Class StartTransactionRequest

    <JsonProperty("connectorId")>
    Property ConnectorId As Byte
    <JsonProperty("idTag")>
    Property IdTag As String
    <JsonProperty("meterStart")>
    Property MeterStart As UInt32
    <JsonProperty("reservationId", NullValueHandling:=NullValueHandling.Ignore)>
    Property ReservationId As UInt16?
    <JsonProperty("timestamp")>
    Property Timestamp As DateTime

  End Class

  Public Class StartTransactionResponse

    <JsonProperty("idTagInfo")>
    Property IdTagInfo As CPIdTagInfo
    <JsonProperty("transactionId")>
    Property TransactionId As Int32

  End Class

End Class
