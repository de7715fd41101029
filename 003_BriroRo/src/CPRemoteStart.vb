' Encodes a remote start request as a connector byte followed by a fixed-width identifier tag and
' decodes the charge point's accept or reject status. The caller fills Request and calls
' EncodeBin, then hands the reply to DecodeBin or New(Data), which set only Response.
' ChargingProfile appears only in the JSON form. There, NullValueHandling.Ignore drops it and
' ConnectorId when they are Nothing.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Request to Start Charging on a CP</summary>
Public Class CPRemoteStart
    Implements IOCPPCommand

    Private _TicketId As String
    Private _Request As New RemoteStartRequest
    Private _Response As New RemoteStartResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.REMOTE_START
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

    Public Property Request() As RemoteStartRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As RemoteStartResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    ''' <summary>Result returned on sucesfull completion</summary>
    Public Class RemoteStartResponse

        ''' <summary>Result returned on sucesfull completion</summary>
        Public Enum REMOTE_START_STATUS As Byte
            Rejected
            Accepted
        End Enum

        ''' <summary>Has the request been accepted by the CP</summary>
        <JsonProperty("status")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Status() As REMOTE_START_STATUS
    End Class

    Public Class RemoteStartRequest

        ''' <summary>N byte: Optional connector point, if not specified, use default connector</summary>
        <JsonProperty("connectorId", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property ConnectorId() As Byte?

        ''' <summary>M byte: Authorization Token ,usually  address in Hexa based</summary>
        <JsonProperty("idTag")>
        Public Property IdTag() As String

        ''' <summary>Allow to request a charging profile</summary>
        <JsonProperty("chargingProfile", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property ChargingProfile() As CPChargingProfile

    End Class

    Public Sub New()
    End Sub

    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Output is three bytes plus the encoded tag. For example, ConnectorId 3 and tag "AB" give 12,
    ''' the command byte, 3, then the bytes of "AB" followed by zero bytes up to CPIdTagInfo.TAG_LEN
    ''' characters.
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
                If Request.ConnectorId Is Nothing Then
                    Writer.Write(Byte.MinValue)
                Else
                    Writer.Write(Request.ConnectorId.Value)
                End If

                ' PadRight only lengthens, so a tag longer than TAG_LEN is sent whole, and
                ' Encoding.Default may give more than one byte per character. BinaryWriter writes
                ' the array raw, with no length prefix.
                Writer.Write(System.Text.Encoding.Default.GetBytes(Request.IdTag.PadRight(CPIdTagInfo.TAG_LEN, Chr(0))))

            End With
            'content reading on completion
            Writer.Close()
            'return bytearray
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Reads the fourth byte as Status, 0 for Rejected and 1 for Accepted. Input under four bytes
    ''' throws EndOfStreamException; otherwise True is returned.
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
