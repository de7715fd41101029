' Builds the binary frame for a remote-stop request and reads the station's binary reply into a
' status. EncodeBin writes only Request and DecodeBin fills only Response, so one instance carries
' a request out and its answer back. The Data constructor decodes at once and ignores the Boolean
' result. Both nested classes also carry Newtonsoft.Json names, and the status is written as its
' enum name, such as "Accepted".
Imports System.IO
Public Class CPRemoteStop
    Implements IOCPPCommand
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.REMOTE_STOP
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    Public Property Request As New RemoteStopRequest
    Public Property Response As New RemoteStopResponse
    Sub New()

    End Sub
    Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Using Buffer As New IO.MemoryStream
            Using bw As New BinaryWriter(Buffer)
                ' The frame starts with a constant 12 and then the command code. TransactionId
                ' follows as four little-endian bytes, so for id 5 the frame is 12, code, 5, 0, 0,
                ' 0.
                bw.Write(CType(12, Byte))
                bw.Write(CType(OCPPCommand, Byte))
                bw.Write(Request.TransactionId)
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
                ' Input shorter than four bytes makes ReadByte throw EndOfStreamException. A byte
                ' outside the enum is stored as it is.
                Response.Status = br.ReadByte 'Byte
                br.Close()
            End Using
        End Using
        Return True
    End Function


    Public Class RemoteStopResponse
        Public Enum REMOTE_STOP_STATUS As Byte
            Rejected = 0
            Accepted = 1
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("status")>
        Public Property Status As REMOTE_STOP_STATUS
    End Class
    Public Class RemoteStopRequest
        <Newtonsoft.Json.JsonProperty("transactionId")>
        Public Property TransactionId As Integer

    End Class
End Class
