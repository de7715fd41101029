Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>Read configuration keys from the CP</summary>
Public Class CPGetConfiguration
    Implements IOCPPCommand

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.GET_CONFIGURATION
        End Get
    End Property

    Public Property TicketId() As String Implements IOCPPCommand.TicketId
    Public Property Request() As New GetConfigurationRequest
    Public Property Response() As New GetConfigurationResponse

    Public Class GetConfigurationRequest
        ''' <summary>Keys asked for; none asks for every key</summary>
        <JsonProperty("key", NullValueHandling:=NullValueHandling.Ignore, ItemConverterType:=GetType(StringEnumConverter))>
        Public Property Key() As List(Of CPKeyValue.KEY_REQUESTED)
    End Class

    Public Class GetConfigurationResponse
        <JsonProperty("configurationKey", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property ConfigurationKey() As List(Of CPKeyValue)

        <JsonProperty("unknownKey", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property UnknownKey() As List(Of String)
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
    ''' Produces 12, the command code, then one byte per key asked for.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Dim Result As List(Of Byte)
        Using MemStream As New MemoryStream()
            Dim Writer As New BinaryWriter(MemStream)
            Writer.Write(CByte(12))
            Writer.Write(CByte(OCPPCommand))
            If Request.Key IsNot Nothing Then
                For Each k In Request.Key
                    Writer.Write(CByte(k))
                Next
            End If
            Writer.Close()
            Result = MemStream.ToArray.ToList
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Three bytes are skipped, then each key follows as its code, the length of its value and
    ''' the value in ASCII, up to the end of the data.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Response.ConfigurationKey = New List(Of CPKeyValue)
        Using MemStream As New MemoryStream(Data.ToArray)
            Dim Reader As New BinaryReader(MemStream)
            Reader.ReadBytes(3)
            While MemStream.Length - MemStream.Position >= 2
                Dim Key = CType(Reader.ReadByte(), CPKeyValue.KEY_REQUESTED)
                Dim Value = System.Text.Encoding.ASCII.GetString(Reader.ReadBytes(Reader.ReadByte()))
                Response.ConfigurationKey.Add(New CPKeyValue With {.Key = Key.ToString(), .Value = Value})
            End While
            Reader.Close()
        End Using
        Return True
    End Function
End Class
