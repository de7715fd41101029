Imports System.IO
Imports Newtonsoft.Json

''' <summary>Request version of the local list in the CP</summary>
Public Class CPGetLocalListVersion
    Implements IOCPPCommand

    Private _TicketId As String
    Private _Request As New GetLocalListVersionRequest
    Private _Response As New GetLocalListVersionResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.GET_LOCAL_LIST_VERSION
        End Get
    End Property

    Public Property TicketId() As String Implements IOCPPCommand.TicketId
        Get
            Return _TicketId
        End Get
        Set
            _TicketId = Value
        End Set
    End Property

    Public Property Request() As GetLocalListVersionRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As GetLocalListVersionResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    Public Class GetLocalListVersionResponse

        ''' <summary>Current version number of the local authentication list in the Charge Point</summary>
        <JsonProperty("listVersion")>
        Public Property Version() As Int32

    End Class

    ''' <summary>
    ''' Has no fields, so it serializes to an empty JSON object and adds nothing to the binary
    ''' form.
    ''' </summary>
    Public Class GetLocalListVersionRequest

    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Decodes into Response only.
    ''' </summary>
    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Produces only 2 bytes: 12 and the command code; this command carries no request data.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Dim Result As List(Of Byte)
        Using MemStream As New MemoryStream()
            Dim Writer As New BinaryWriter(MemStream)
            With Writer
                'IDENTIFIER
                Writer.Write(CByte(12))
                'OCPP COMMAND
                Writer.Write(CByte(OCPPCommand))
            End With
            'content reading on completion
            Writer.Close()
            'return bytearray
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Needs at least 7 bytes. Three are skipped, then Version is read as a little-endian
    ''' Int32; for example, 42, 0, 0, 0 gives version 42. Shorter data throws
    ''' EndOfStreamException. Always returns True.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using MemStream As New MemoryStream(Data.ToArray)
            Dim Reader As New BinaryReader(MemStream)
            With Reader
                .ReadByte()
                .ReadByte()
                .ReadByte()
                Response.Version = .ReadInt32
            End With
            'content reading on completion
            Reader.Close()
        End Using
        Return True
    End Function
End Class
