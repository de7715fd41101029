' Encodes a reserve-now request as a binary frame and decodes the station's one-byte reply status.
' The frame holds a constant 12 and the command code, then connector, expiry, reservation id and
' id tag in that fixed order, which the receiver must read in the same order. Only Request is
' encoded and only Response is decoded. ParentIdTag and the JSON names exist only for
' Newtonsoft.Json serialisation.
Imports System.IO
Imports System.Text
Public Class CPReserveNow
    Implements IOCPPCommand
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.RESERVE_NOW
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    Public Property Request As New ReserveNowRequest
    Public Property Response As New ReserveNowResponse
    Sub New()

    End Sub
    Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Using Buffer As New IO.MemoryStream
            Using bw As New BinaryWriter(Buffer)
                bw.Write(CType(12, Byte))
                bw.Write(CType(OCPPCommand, Byte))
                bw.Write(Request.ConnectorId) 'Byte
                ' The date bytes come from ToolTypes.DateToBin and are written exactly as it
                ' returns them.
                bw.Write(ToolTypes.DateToBin(Request.ExpiryDate))
                ' ReservationId is a UInteger, written as four little-endian bytes.
                bw.Write(Request.ReservationId) 'UINT32
                ' PadRight fills a shorter tag with zero characters up to CPIdTagInfo.TAG_LEN but
                ' never cuts a longer one, so a long tag makes the frame longer. A null IdTag
                ' throws here. The bytes come from Encoding.Default, so a non-ASCII character may
                ' take more than one byte.
                bw.Write(Encoding.Default.GetBytes(Request.IdTag.PadRight(CPIdTagInfo.TAG_LEN, Chr(0)))) 'String21
                bw.Close()
                Return Buffer.ToArray.ToList
            End Using
        End Using
    End Function
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using buffer As New System.IO.MemoryStream(Data.ToArray)
            Using br As New System.IO.BinaryReader(buffer)
                br.ReadByte() 'Reserved
                br.ReadByte() 'Type
                br.ReadByte() 'Command
                ' The three header bytes are skipped without checks. Fewer than four bytes makes
                ' ReadByte throw.
                Response.Status = br.ReadByte 'Byte
                br.Close()
            End Using
        End Using
        Return True
    End Function


    Public Class ReserveNowResponse
        Public Enum RESERVE_STATUS As Byte
            Rejected = 0
            Faulted = 1
            Occupied = 2
            Accepted = 3
            Unavailable = 4
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("status")>
        Public Property Status As RESERVE_STATUS
    End Class
    Public Class ReserveNowRequest
        <Newtonsoft.Json.JsonProperty("connectorId")>
        Public Property ConnectorId As Byte
        <Newtonsoft.Json.JsonProperty("expiryDate")>
        Public Property ExpiryDate As DateTime
        <Newtonsoft.Json.JsonProperty("idTag")>
        Public Property IdTag As String
        ''' <summary>
        ''' ParentIdTag is left out of the JSON when it is Nothing and is never written to the
        ''' binary frame.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("parentIdTag", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property ParentIdTag As String
        <Newtonsoft.Json.JsonProperty("reservationId")>
        Public Property ReservationId As UInteger
    End Class
End Class
