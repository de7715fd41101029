' Builds the binary frame for a reservation cancel request and reads the charge point's reply
' status from a binary frame. A caller fills Request and calls EncodeBin to get the bytes. The
' reply bytes then go to DecodeBin, or to the New(Data) constructor, which stores the outcome in
' Response. The nested classes also carry JSON names, so the same objects can be serialized with
' Newtonsoft.Json.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Cancel a reservation in the CP</summary>
Public Class CPCancelReservation
    Implements IOCPPCommand

    ''' <summary>
    ''' Kept for the IOCPPCommand contract; neither EncodeBin nor DecodeBin reads it.
    ''' </summary>
    Private _TicketId As String
    Private _Request As New CancelReservationRequest
    Private _Response As New CancelReservationResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.CANCEL_RESERVATION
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

    Public Property Request() As CancelReservationRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As CancelReservationResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    ''' <summary>Result returned on sucesfull completion</summary>
    Public Class CancelReservationResponse

        ''' <summary>Result returned on sucesfull completion</summary>
        Public Enum CANCEL_STATUS As Byte
            Rejected
            Accepted
        End Enum

        ''' <summary>Has the request been accepted by the CP</summary>
        <JsonProperty("status")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Status() As CANCEL_STATUS
    End Class

    Public Class CancelReservationRequest

        ''' <summary>4 bytes: id of the reservation to cancel</summary>
        <JsonProperty("reservationId")>
        Public Property ReservationId As UInt32

    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only Response is filled here; Request keeps a ReservationId of 0.
    ''' </summary>
    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Produces six bytes: the fixed byte 12, the command byte, then ReservationId as a
    ''' little-endian UInt32. For example, id 258 is sent as 12, command, 2, 1, 0, 0.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Dim Result As List(Of Byte)
        Using MemStream As New MemoryStream()
            ' Close flushes this writer and also closes MemStream; ToArray still works on a closed
            ' MemoryStream, so the bytes are copied after Close.
            Dim Writer As New BinaryWriter(MemStream)
            With Writer
                'IDENTIFIER
                Writer.Write(CByte(12))
                'OCPP COMMAND
                Writer.Write(CByte(OCPPCommand))
                'RequestData 
                Writer.Write(Request.ReservationId)

            End With
            'content reading on completion
            Writer.Close()
            'return bytearray
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Needs at least four bytes. Three are skipped and the fourth becomes Status, 0 for Rejected
    ''' and 1 for Accepted. Shorter data throws EndOfStreamException; otherwise the result is True.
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
