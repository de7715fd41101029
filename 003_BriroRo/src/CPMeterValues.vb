' Decodes a binary meter-values frame into a MeterValuesRequest whose JSON names come from the
' Newtonsoft attributes, and builds a short binary reply. The data-taking constructor creates
' fresh Request and Response objects and then calls DecodeBin, so a decoded command is ready to
' serialise at once. DecodeBin builds one CPMeterValueSample holding three CPSampledValue entries
' and a timestamp, and appends it to Request.MeterValue. Calling DecodeBin again on the same
' instance appends a second sample. The reply takes no fields from Response.
Imports System.Collections.Generic
Imports System.IO
Imports Newtonsoft.Json

Public Class CPMeterValues

  Implements IOCPPCommand

  Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.METER_VALUES
    End Get
  End Property

  Property TicketId() As String Implements IOCPPCommand.TicketId

  Property Request As MeterValuesRequest

  Property Response As MeterValuesResponse

  Sub New()
    Me.Request = New MeterValuesRequest()
    Me.Response = New MeterValuesResponse()
  End Sub

  Sub New(ByVal Data As List(Of Byte))
    Me.Request = New MeterValuesRequest()
    Me.Response = New MeterValuesResponse()
    Me.DecodeBin(Data)
  End Sub

  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Using MemStream As New MemoryStream
      Dim BinStreamWriter As New BinaryWriter(MemStream)
      ' The reply is header byte 11 and then the command code, two bytes in all. Closing the
      ' writer flushes it, and MemoryStream.ToArray still works after the stream is closed.
      BinStreamWriter.Write(CType(11, Byte))
      BinStreamWriter.Write(CType(Me.OCPPCommand, Byte))
      BinStreamWriter.Close()
      Return MemStream.ToArray.ToList
    End Using
  End Function

  Public Function DecodeBin(ByVal Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Using MemStream As New MemoryStream(Data.ToArray)
      Dim BinStreamReader As New BinaryReader(MemStream)
      ' The first three bytes are skipped unread, and the connector id sits at offset 3.
      ' BinaryReader reads fields little-endian. A frame shorter than 36 bytes ends in
      ' EndOfStreamException.
      BinStreamReader.ReadByte()
      BinStreamReader.ReadByte()
      BinStreamReader.ReadByte()
      Me.Request.ConnectorId = BinStreamReader.ReadByte()

      ' Offsets 4-10 hold a two-byte year, then one byte each for month, day, hour, minute and
      ' second. An impossible date such as month 13 makes the DateTime constructor below throw.
      Dim Year As UInt16 = BinStreamReader.ReadUInt16
      Dim Month As Byte = BinStreamReader.ReadByte
      Dim Day As Byte = BinStreamReader.ReadByte
      Dim Hour As Byte = BinStreamReader.ReadByte
      Dim Minute As Byte = BinStreamReader.ReadByte
      Dim Second As Byte = BinStreamReader.ReadByte

      Dim MeterValueSample As New CPMeterValueSample
      Dim SampledValue As New CPSampledValue
      With SampledValue
        ' Each sampled value takes seven bytes: a four-byte unsigned value kept as its decimal
        ' string, then measurand, location and unit codes cast to their enums without range
        ' checks.
        .Value = BinStreamReader.ReadUInt32.ToString
        .Measurand = CType(BinStreamReader.ReadByte, CPSampledValue.MEASURANDS)
        .Location = CType(BinStreamReader.ReadByte, CPSampledValue.LOCATIONS)
        .Unit = CType(BinStreamReader.ReadByte, CPSampledValue.UNITS)
      End With
      Dim SampledValue2 As New CPSampledValue
      With SampledValue2
        .Value = BinStreamReader.ReadUInt32.ToString
        .Measurand = CType(BinStreamReader.ReadByte, CPSampledValue.MEASURANDS)
        .Location = CType(BinStreamReader.ReadByte, CPSampledValue.LOCATIONS)
        .Unit = CType(BinStreamReader.ReadByte, CPSampledValue.UNITS)
      End With
      Dim SampledValue3 As New CPSampledValue
      With SampledValue3
        ' Only the third value depends on this flag. A raw 12345 becomes "12.345" when the flag is
        ' set and "12345" when it is not.
        If (CPTunning.MeterValueLowLevelUseMA) Then
          .Value = ((BinStreamReader.ReadUInt32) / 1000.0F).ToString
        Else
          .Value = BinStreamReader.ReadUInt32.ToString
        End If
        .Measurand = CType(BinStreamReader.ReadByte, CPSampledValue.MEASURANDS)
        .Location = CType(BinStreamReader.ReadByte, CPSampledValue.LOCATIONS)
        .Unit = CType(BinStreamReader.ReadByte, CPSampledValue.UNITS)
      End With

      MeterValueSample.Timestamp = New DateTime(Year, Month, Day, Hour, Minute, Second, DateTimeKind.Utc)
      MeterValueSample.SampledValue.Add(SampledValue)
      MeterValueSample.SampledValue.Add(SampledValue2)
      MeterValueSample.SampledValue.Add(SampledValue3)

      ' The transaction id is at offsets 32-35. Under VB's default overflow checking, CInt raises
      ' OverflowException for raw values above 2147483647.
      Me.Request.TransactionId = CInt(BinStreamReader.ReadUInt32)

      Me.Request.MeterValue.Add(MeterValueSample)
      BinStreamReader.Close()
    End Using

    ' Returns True whenever decoding finishes, so bad input shows up as an exception and never as
    ' False.
    Return True
  End Function

  Public Class MeterValuesRequest

    <JsonProperty("connectorId")>
    Property ConnectorId As Byte

    <JsonProperty("transactionId", NullValueHandling:=NullValueHandling.Ignore)>
    Property TransactionId As Int32?

    <JsonProperty("meterValue")>
    Property MeterValue As List(Of CPMeterValueSample)

    ''' <summary>
    ''' Creating the list here lets DecodeBin add to it without a null check.
    ''' </summary>
    Public Sub New()
      Me.MeterValue = New List(Of CPMeterValueSample)
    End Sub

  End Class

  Public Class MeterValuesResponse
  End Class

End Class

Public Class CPMeterValueSample

  <JsonProperty("timestamp")>
  Property Timestamp As DateTime

  <JsonProperty("sampledValue")>
  Property SampledValue As List(Of CPSampledValue)

  Public Sub New()
    ' CPMeterValueSample likewise needs this list in place before DecodeBin adds its three values.
    Me.SampledValue = New List(Of CPSampledValue)
  End Sub

End Class
