' Encodes a request to set one connector operative or inoperative into a binary frame and decodes
' the charge point's answer status. The caller fills Request before EncodeBin. DecodeBin, called
' directly or through New(Data), writes only Response. The enums also serve as the JSON vocabulary
' through StringEnumConverter, so they serialize by name rather than by number.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Change a connector availability status in the CP</summary>
Public Class CPChangeAvailability
    Implements IOCPPCommand

    Private _TicketId As String
    Private _Request As New ChangeAvailabilityRequest
    Private _Response As New ChangeAvailabilityResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.CHANGE_AVAILABILITY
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

    Public Property Request() As ChangeAvailabilityRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As ChangeAvailabilityResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    ''' <summary>Result returned on sucesfull completion</summary>
    Public Class ChangeAvailabilityResponse

        ''' <summary>Result returned on sucesfull completion</summary>
        Public Enum AVAILABILITY_STATUS As Byte
            ''' <summary>
            ''' DecodeBin maps reply byte 0 to Rejected, 1 to Accepted and 2 to Scheduled, so this
            ''' order must match the charge point's codes.
            ''' </summary>
            Rejected
            Accepted
            Scheduled 'The change is scheduled to occur at a future time.
        End Enum

        ''' <summary>Has the request been accepted by the CP</summary>
        <JsonProperty("status")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Status() As AVAILABILITY_STATUS
    End Class

    Public Class ChangeAvailabilityRequest

        ''' <summary>Requested L.A status</summary>
        Public Enum AVAILABILITY_TYPE As Byte
            ''' <summary>
            ''' EncodeBin sends the underlying byte, 0 for Inoperative and 1 for Operative, so
            ''' reordering these changes the frame.
            ''' </summary>
            Inoperative
            Operative
        End Enum

        ''' <summary>E.G: 1 byte byte0 = connectorID, byte1 = AVAILABILITY_TYPE</summary>
        <JsonProperty("connectorId")>
        Public Property ConnectorId As Byte

        ''' <summary>Requested L.A status</summary>
        <JsonProperty("type")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Type As AVAILABILITY_TYPE

    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only Response is decoded; Request stays at connector 0 and Inoperative.
    ''' </summary>
    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Produces four bytes. For example, connector 2 set Operative gives 12, the command byte, 2,
    ''' 1.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Dim Result As List(Of Byte)
        Using MemStream As New MemoryStream()
            ' Close flushes the writer and closes MemStream; ToArray still works on the closed
            ' stream, so the copy is taken afterwards.
            Dim Writer As New BinaryWriter(MemStream)
            With Writer
                'IDENTIFIER
                Writer.Write(CByte(12))
                'OCPP COMMAND
                Writer.Write(CByte(OCPPCommand))
                'RequestData
                Writer.Write(Request.ConnectorId)
                Writer.Write(CByte(Request.Type))
            End With
            'content reading on completion
            Writer.Close()
            'return bytearray
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Needs at least four bytes. The fourth is taken as Status, so 2 gives Scheduled. Fewer bytes
    ''' throw EndOfStreamException; otherwise True is returned.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using MemStream As New MemoryStream(Data.ToArray)
            Dim Reader As New BinaryReader(MemStream)
            With Reader
                .ReadByte()
                .ReadByte()
                .ReadByte()
                Response.Status = .ReadByte()
            End With
            'content reading on completion
            Reader.Close()
        End Using
        Return True
    End Function
End Class
