' Encodes a trigger-message request as a four-byte binary frame and decodes the one-byte reply
' status. The frame is a constant 12, the command code, the connector byte and the requested
' message code. EncodeBin reads only Request and DecodeBin writes only Response. The Data
' constructor decodes at once and drops the result. The nested classes also map to Newtonsoft.Json
' names, and their enums are written as names.
Imports System.IO
Public Class CPTriggerMessage
    Implements IOCPPCommand
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.TRIGGER_MESSAGE
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    Public Property Request As New TriggerMessageRequest
    Public Property Response As New TriggerMessageResponse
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
                ' A missing connector is sent as 0, the same byte as connector 0, so the two
                ' cannot be told apart in the frame.
                If Request.ConnectorId Is Nothing Then
                    bw.Write(CType(0, Byte))
                Else
                    bw.Write(CType(Request.ConnectorId, Byte))
                End If
                ' RequestedMessage defaults to 0, which is not a member. For Heartbeat on
                ' connector 2 the frame is 12, code, 2, 2.
                bw.Write(CType(Request.RequestedMessage, Byte))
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
                ' The header bytes are skipped unchecked. Fewer than four bytes throws. A value
                ' such as 2 maps to NotImplemented.
                Response.Status = br.ReadByte 'Byte
                br.Close()
            End Using
        End Using
        Return True
    End Function


    Public Class TriggerMessageResponse
        Public Enum TRIGGER_STATUS As Byte
            Rejected = 0
            Accepted = 1
            NotImplemented = 2
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("status")>
        Public Property Status As TRIGGER_STATUS
    End Class
    Public Class TriggerMessageRequest
        Public Enum TRIGGER_MESSAGES As Byte
            BootNotification = 1
            Heartbeat = 2
            MeterValues = 3
            StatusNotification = 4
            DiagnosticsStatusNotification = 5
            FirmwareStatusNotification = 6
        End Enum
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        <Newtonsoft.Json.JsonProperty("requestedMessage")>
        Public Property RequestedMessage As TRIGGER_MESSAGES
        ''' <summary>
        ''' The nullable connector is left out of the JSON when it is Nothing.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("connectorId", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property ConnectorId As Byte?
    End Class
End Class
