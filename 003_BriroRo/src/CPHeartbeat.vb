' Handles Heartbeat. The request has no content, so DecodeBin only steps over the three header
' bytes, and EncodeBin replies with the time held in Response.CurrentTime.
Imports System.IO
Imports Newtonsoft.Json

Public Class CPHeartbeat
  Implements IOCPPCommand

#Region "Properties"
  Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
    Get
      Return IOCPPCommand.COMMANDS.HEARTBEAT
    End Get
  End Property
  Property TicketId As String Implements IOCPPCommand.TicketId
  Property Request As New HeartbeatRequest
  Property Response As New HeartbeatResponse
#End Region

#Region "Subclasses"
  Public Class HeartbeatRequest
  End Class

  Public Class HeartbeatResponse
    <JsonProperty("currentTime")>
    Property CurrentTime As DateTime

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
    Dim ms As New MemoryStream()

    Dim bw As New BinaryWriter(ms)

    bw.Write(CByte(11)) 'Intro
    bw.Write(CByte(OCPPCommand))
    ' The reply is the intro byte, the command byte and seven date bytes, nine in all. CurrentTime
    ' is written as it stands, so it must be set before encoding or DateTime's default value is
    ' sent.
    bw.Write(ToolTypes.DateToBin(Response.CurrentTime))

    bw.Close()

    Dim ret = ms.ToArray.ToList

    ms.Close()

    Return ret
  End Function

  Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
    Dim ms As New MemoryStream(Data.ToArray)
    Dim br As New BinaryReader(ms)
    br.ReadByte() 'Intro
    br.ReadByte() 'Command
    br.ReadByte() 'len

    br.Close()
    ms.Close()
    Return True
  End Function
#End Region

End Class
