' Encodes a configuration change as a key byte plus a 32-bit numeric value and decodes the charge
' point's status reply. Before sending, EncodeBin rewrites three keys to other keys and turns the
' string Value into an unsigned number, so only numeric settings travel in the binary frame.
' DecodeBin, used directly or by New(Data), fills only Response.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Change a configuration value in the CP</summary>
Public Class CPChangeConfiguration
    Implements IOCPPCommand

    Private _TicketId As String
    Private _Request As New ChangeConfigurationRequest
    Private _Response As New ChangeConfigurationResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.CHANGE_CONFIG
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

    Public Property Request() As ChangeConfigurationRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As ChangeConfigurationResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    ''' <summary>Result returned on sucesfull completion</summary>
    Public Class ChangeConfigurationResponse

        ''' <summary>Result returned on sucesfull completion</summary>
        Public Enum CONFIG_STATUS As Byte
            Rejected
            Accepted
            RebootRequired
            NotSupported
        End Enum

        ''' <summary>Has the request been accepted by the CP</summary>
        <JsonProperty("status")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Status() As CONFIG_STATUS
    End Class

    Public Class ChangeConfigurationRequest

        ''' <summary>
        ''' Serialized by name in JSON, but sent as its byte value in the binary frame, after the
        ''' substitution done in EncodeBin.
        ''' </summary>
        <JsonProperty("key")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Key() As CPKeyValue.KEY_REQUESTED

        ''' <summary>
        ''' Kept as text for JSON; EncodeBin sends its number only when IsNumeric accepts it.
        ''' </summary>
        <JsonProperty("value")>
        Public Property Value() As String

    End Class

    Public Sub New()
    End Sub

    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Produces seven bytes: 12, the command byte, the key byte, then the value as a little-endian
    ''' UInt32. For example, Value "300" becomes 44, 1, 0, 0.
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
                'RequestData
                Dim keyRequested As CPKeyValue.KEY_REQUESTED = Request.Key

                'due to will not be supported in monitored server
                If keyRequested = CPKeyValue.KEY_REQUESTED.HeartbeatInterval Then keyRequested = CPKeyValue.KEY_REQUESTED.AllowOfflineTxForUnknownId
                If keyRequested = CPKeyValue.KEY_REQUESTED.MeterValueSampleInterval Then keyRequested = CPKeyValue.KEY_REQUESTED.AuthorizationCacheEnabled
                If keyRequested = CPKeyValue.KEY_REQUESTED.WebSocketPingInterval Then keyRequested = CPKeyValue.KEY_REQUESTED.ConnectionTimeOut

                ' The substitution above works on a local copy, so Request.Key keeps the key the
                ' caller set.
                Writer.Write(CByte(keyRequested))
                'write chager value
                If IsNumeric(Request.Value) Then
                    ' IsNumeric also accepts text such as "2.6" or "-5". The conversion rounds
                    ' fractions, so 2.6 sends 3, and throws OverflowException for negatives or
                    ' values above UInteger.MaxValue. A Nothing Value is not numeric and sends 0.
                    Writer.Write(CType(Request.Value, UInteger))
                Else
                    'in case that fails by default is reset
                    Writer.Write(0UI)
                End If
            End With
            'content reading on completion
            Writer.Close()
            'return bytearray
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Reads the same reply layout as the other commands: three skipped bytes, then a status byte
    ''' where 2 means RebootRequired and 3 NotSupported. Fewer than four bytes throws
    ''' EndOfStreamException.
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
