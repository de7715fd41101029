Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Send a local authorization list to the CP</summary>
Public Class CPSendLocalList
    Implements IOCPPCommand

    ''' <summary>
    ''' Its value, 21, is the second byte EncodeBin writes, after the leading 12.
    ''' </summary>
    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.SEND_LOCAL_LIST
        End Get
    End Property

    Public Property TicketId() As String Implements IOCPPCommand.TicketId
    Public Property Request() As New SendLocalListRequest
    ''' <summary>
    ''' Filled only by DecodeBin; EncodeBin reads Request alone.
    ''' </summary>
    Public Property Response() As New SendLocalListResponse

    Public Class SendLocalListRequest
        ''' <summary>
        ''' Sent as one byte, Differential 0 and Full 1, while JSON carries the names through
        ''' StringEnumConverter.
        ''' </summary>
        Public Enum UPDATE_TYPE As Byte
            Differential
            Full
        End Enum

        <JsonProperty("listVersion")>
        Public Property ListVersion() As UInteger

        <JsonProperty("localAuthorizationList")>
        Public Property LocalAuthorizationList() As New List(Of CPAuthorizationData)

        <JsonProperty("updateType")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property UpdateType() As UPDATE_TYPE
    End Class

    Public Class SendLocalListResponse
        ''' <summary>
        ''' DecodeBin stores the reply byte here directly, so 0 is Accepted and 3 is
        ''' VersionMismatch.
        ''' </summary>
        Public Enum SEND_LOCAL_LIST_STATUS As Byte
            Accepted
            Failed
            NotSupported
            VersionMismatch
        End Enum

        <JsonProperty("status")>
        <JsonConverter(GetType(StringEnumConverter))>
        Public Property Status() As SEND_LOCAL_LIST_STATUS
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
    ''' Produces 12, the command code, the list version (little-endian UInt32), the update type,
    ''' the number of entries, then each tag padded with NUL to CPIdTagInfo.TAG_LEN bytes
    ''' followed by its status.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Dim Result As List(Of Byte)
        Using MemStream As New MemoryStream()
            Dim Writer As New BinaryWriter(MemStream)
            Writer.Write(CByte(12))
            Writer.Write(CByte(OCPPCommand))
            ' A UInteger goes out as four little-endian bytes: version 5 becomes 05 00 00 00.
            Writer.Write(Request.ListVersion)
            Writer.Write(CByte(Request.UpdateType))
            ' The count is one byte, so CByte throws OverflowException for more than 255 entries.
            Writer.Write(CByte(Request.LocalAuthorizationList.Count))
            For Each Entry In Request.LocalAuthorizationList
                ' ASCII yields one byte per character, so every tag fills exactly TAG_LEN bytes:
                ' shorter ones gain trailing NULs and longer ones are cut; an IdTag of Nothing
                ' throws.
                Writer.Write(System.Text.Encoding.ASCII.GetBytes(Entry.IdTag.PadRight(CPIdTagInfo.TAG_LEN, Chr(0)).Substring(0, CPIdTagInfo.TAG_LEN)))
                ' An entry without IdTagInfo is sent as Accepted.
                Writer.Write(CByte(If(Entry.IdTagInfo Is Nothing, CPIdTagInfo.IDTAG_STATUS.Accepted, Entry.IdTagInfo.Status)))
            Next
            Writer.Close()
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Three bytes are skipped and the fourth is the status.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using MemStream As New MemoryStream(Data.ToArray)
            Dim Reader As New BinaryReader(MemStream)
            Reader.ReadBytes(3)
            ' The fourth byte becomes the status; data shorter than four bytes makes ReadByte
            ' throw EndOfStreamException.
            Response.Status = Reader.ReadByte()
            Reader.Close()
        End Using
        ' Reached only when reading succeeded; a short reply throws instead of returning False.
        Return True
    End Function
End Class
