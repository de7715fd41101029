''' <summary>
''' Update-firmware command whose request exists only as JSON data.
''' </summary>
Public Class CPUpdateFirmware
    Implements IOCPPCommand
    ''' <summary>
    ''' Fixed for every instance, so callers can dispatch on it without inspecting Request.
    ''' </summary>
    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.UPDATE_FIRMWARE
        End Get
    End Property
    Public Property TicketId As String Implements IOCPPCommand.TicketId
    ''' <summary>
    ''' Initialized at construction, so Request and Response are non-null unless reassigned.
    ''' </summary>
    Public Property Request As New UpdateFirmwareRequest
    Public Property Response As New UpdateFirmwareResponse
    Sub New()

    End Sub
    Sub New(Data As List(Of Byte))
        ' Ends up with default Request values, since DecodeBin reads nothing from Data.
        DecodeBin(Data)
    End Sub
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        ' Returns Nothing rather than an empty list, so callers must check for Nothing before
        ' using the result.
        Return Nothing
    End Function
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        ' Reports success without reading Data.
        Return True
    End Function


    ''' <summary>
    ''' This class has no properties, so Newtonsoft serializes it as an empty JSON object.
    ''' </summary>
    Public Class UpdateFirmwareResponse
    End Class
    Public Class UpdateFirmwareRequest
        ''' <summary>
        ''' JsonProperty maps each property to its camelCase JSON key.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("location")>
        Public Property Location As String
        <Newtonsoft.Json.JsonProperty("retries")>
        Public Property Retries As UInteger
        <Newtonsoft.Json.JsonProperty("retrieveDate")>
        Public Property RetrieveDate As DateTime
        <Newtonsoft.Json.JsonProperty("retryInterval")>
        Public Property RetryInterval As UInteger
    End Class
End Class
