' Sends a reset request as a three-byte binary frame and reads the reply's status byte. The frame
' is a constant 12, the command code and the reset type. DecodeBin skips three header bytes,
' stores the fourth in Response.Status and returns True unless the read throws. Request and
' Response also carry Newtonsoft.Json names, with their enums written as names.
Imports System.IO
Public Class CPReset
    Implements IOCPPCommand
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.RESET
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    Public Property Request As New ResetRequest
    Public Property Response As New ResetResponse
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
                ' Type defaults to 0, which is neither Hard nor Soft. A ResetRequest left unset
                ' therefore sends 0, for example 12, code, 0.
                bw.Write(CType(Request.Type, Byte))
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
                ' Fewer than four bytes throws EndOfStreamException. Until DecodeBin runs, Status
                ' keeps its default of 0, which is Rejected.
                Response.Status = br.ReadByte 'Byte
                br.Close()
            End Using
        End Using
        Return True
    End Function


    Public Class ResetResponse
        Public Enum RESET_STATUS As Byte
            Rejected = 0
            Accepted = 1
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("status")>
        Public Property Status As RESET_STATUS
    End Class
    Public Class ResetRequest
        ''' <summary>
        ''' The values start at 1, so a request must set Type before it is encoded.
        ''' </summary>
        Public Enum RESET_TYPE As Byte
            Hard = 1
            Soft = 2
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("type")>
        Public Property Type As RESET_TYPE

    End Class
End Class
