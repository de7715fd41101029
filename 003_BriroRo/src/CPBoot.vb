' Handles BootNotification. DecodeBin turns the charge point's binary frame into
' Request.FirmwareVersion, and EncodeBin sends back the current time and interval from Response.
' Only the firmware version is taken from the frame, and the other request fields serve the JSON
' form. The JSON attributes leave out the serial numbers and the firmware version when they are
' Nothing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class CPBoot
  Implements IOCPPCommand

#Region "Properties"
  Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.BOOT_NOTIFICATION
    End Get
  End Property
  Property TicketId As String Implements IOCPPCommand.TicketId
  Property Request As New BootRequest
  Property Response As New BootResponse
#End Region

#Region "Subclasses"
  Public Class BootRequest
    <JsonProperty("chargeBoxSerialNumber", NullValueHandling:=NullValueHandling.[Ignore])>
    Property ChargeBoxSerialNumber As String
    <JsonProperty("chargePointModel")>
    Property ChargePointModel As String
    <JsonProperty("chargePointSerialNumber", NullValueHandling:=NullValueHandling.[Ignore])>
    Property ChargePointSerialNumber As String
    <JsonProperty("chargePointVendor")>
    Property ChargePointVendor As String
    <JsonProperty("firmwareVersion", NullValueHandling:=NullValueHandling.[Ignore])>
    Property FirmwareVersion As String
  End Class

  Public Class BootResponse
    ''' <summary>
    ''' StringEnumConverter writes these by name, while the binary byte values 0 to 2 follow
    ''' declaration order.
    ''' </summary>
    Public Enum BOOT_STATUS As Byte
      Accepted
      Pending
      Rejected
    End Enum

    <JsonProperty("currentTime")>
    Property CurrentTime As DateTime
    <JsonProperty("interval")>
    Property Interval As UShort
    <JsonConverter(GetType(StringEnumConverter))>
    <JsonProperty("status")>
    Property Status As BOOT_STATUS
  End Class
#End Region

#Region "Constructors"
  Public Sub New()

  End Sub

  Public Sub New(Data As List(Of Byte))
    Me.DecodeBin(Data)
  End Sub
#End Region

#Region "Methods"
  Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
    Dim ms As New IO.MemoryStream

    Dim bw As New IO.BinaryWriter(ms)

    bw.Write(CByte(11)) 'Intro
    bw.Write(CByte(OCPPCommand))
    bw.Write(ToolTypes.DateToBin(Response.CurrentTime))
    ' Interval goes out as a two-byte little-endian UShort after the seven date bytes, which makes
    ' the reply eleven bytes.
    bw.Write(Response.Interval)

    bw.Close()

    Dim ret = ms.ToArray.ToList

    ms.Close()

    Return ret
  End Function

  Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Dim ms As New IO.MemoryStream(Data.ToArray)
    Dim br As New IO.BinaryReader(ms)
    br.ReadByte() 'Intro
    br.ReadByte() 'Command
    br.ReadByte() 'len

    ' Two version bytes form major.minor, so bytes 2 and 5 give 2.5. One further byte follows and
    ' is skipped.
    Request.FirmwareVersion = String.Format("{0}.{1}", br.ReadByte(), br.ReadByte())
    br.ReadByte()

    ' Six bytes have been consumed at this point, so a longer frame carries an extension of up to
    ' 64 NUL-padded characters. Bytes below 32 are dropped and the rest are appended after '#',
    ' for example 2.5#abc. Any failure in this step leaves only major.minor.
    If br.BaseStream.Length > 6 Then
      Try
        Dim ext As String = New String(br.ReadChars(64)).Replace(vbNullChar, "")
        Common.Log.Info(String.Format("Ext. Firmware {0}", ext))
        Dim ExtBytes As Byte() = System.Text.Encoding.Default.GetBytes(ext)
        Dim result As String = ""

        For Each b As Byte In ExtBytes
          If b >= 32 Then
            result = result & Chr(b)
          End If
        Next

        Request.FirmwareVersion &= String.Format("#{0}", result)
      Catch ex As Exception
      End Try
    End If


    br.Close()
    ms.Close()
    Return True
  End Function
#End Region

End Class
