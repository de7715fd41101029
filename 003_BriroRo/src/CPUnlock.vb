' Encodes an unlock-connector request as a binary frame and decodes the station's one-byte reply
' status. The frame is only a constant 12, the command code and the connector byte. DecodeBin
' skips three header bytes and stores the fourth in Response.Status. The Data constructor decodes
' at once and ignores the result.
Imports System.IO
Public Class CPUnlock
    Implements IOCPPCommand
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.UNLOCK
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    Public Property Request As New UnlockRequest
    Public Property Response As New UnlockResponse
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
                ' ConnectorId is a Byte, so it takes one byte. Connector 1 gives the three-byte
                ' frame 12, code, 1.
                bw.Write(Request.ConnectorId)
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
                ' Input shorter than four bytes makes ReadByte throw EndOfStreamException. Any
                ' byte value is stored without a check against the enum.
                Response.Status = br.ReadByte 'Byte
                br.Close()
            End Using
        End Using
        Return True
    End Function


    Public Class UnlockResponse
        Public Enum UNLOCK_STATUS As Byte
            ''' <summary>
            ''' Because UnlockFailed is 0, a Response that has not been decoded reads as
            ''' UnlockFailed.
            ''' </summary>
            UnlockFailed = 0
            Unlocked = 1
            NotSupported = 2
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("status")>
        Public Property Status As UNLOCK_STATUS
    End Class
    Public Class UnlockRequest
        <Newtonsoft.Json.JsonProperty("connectorId")>
        Public Property ConnectorId As Byte

    End Class
End Class
