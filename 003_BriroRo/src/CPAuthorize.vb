' Handles the Authorize exchange in a compact binary form. DecodeBin takes the charge point's
' frame and fills Request.IdTag, and EncodeBin builds the reply from Response.IdTagInfo. The JSON
' attributes give the same objects their OCPP JSON names.
Imports System.IO
Imports Newtonsoft.Json

Public Class CPAuthorize
  Implements IOCPPCommand

#Region "Properties"
  Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.AUTHORIZE
    End Get
  End Property
  Property TicketId As String Implements IOCPPCommand.TicketId
  Property Request As New AuthorizeRequest
  Property Response As New AuthorizeResponse
#End Region

#Region "Subclasses"
  Public Class AuthorizeRequest
    <JsonProperty("idTag")>
    Property IdTag As String
  End Class

  Public Class AuthorizeResponse
    <JsonProperty("idTagInfo")>
    Property IdTagInfo As CPIdTagInfo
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
    Dim ms = New MemoryStream()

    Dim bw = New BinaryWriter(ms)

    bw.Write(CByte(11)) 'Intro
    bw.Write(CByte(OCPPCommand))
    ' Response.IdTagInfo must be set before encoding, because its Status and ExpiryDate are read
    ' directly. The reply is the intro byte, the command byte, a status byte and seven date bytes,
    ' ten bytes in all.
    bw.Write(CByte(Response.IdTagInfo.Status))
    bw.Write(ToolTypes.DateToBin(Response.IdTagInfo.ExpiryDate))

    bw.Close()

    Dim ret = ms.ToArray.ToList

    ms.Close()

    Return ret
  End Function

  Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Dim ms = New MemoryStream(Data.ToArray)
    Dim br = New BinaryReader(ms)
    br.ReadByte() 'Intro
    br.ReadByte() 'Command
    br.ReadByte() 'len

    ' The tag is a fixed 20-character field padded with NUL characters, so ABC followed by 17 NULs
    ' decodes to ABC.
    Request.IdTag = New String(br.ReadChars(20)).Replace(vbNullChar, "")

    br.Close()
    ms.Close()
    Return True
  End Function
#End Region

End Class
