' Holds the parameters of a diagnostics upload request and the returned file name as objects for
' Newtonsoft.Json serialization, with no binary frame behind them. EncodeBin returns Nothing and
' DecodeBin reads nothing, so the binary path never touches Request or Response. New(Data)
' therefore leaves Response.FileName as Nothing.
Imports Newtonsoft.Json

''' <summary>Request to retrieve a Diagnostic file from the CP</summary>
Public Class CPGetDiagnostics
    Implements IOCPPCommand

    Private _TicketId As String
    Private _Request As New GetDiagnosticsRequest
    Private _Response As New GetDiagnosticsResponse

    Public ReadOnly Property OCPPCommand() As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.GET_DIAGNOSTICS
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

    Public Property Request() As GetDiagnosticsRequest
        Get
            Return _Request
        End Get
        Set
            _Request = Value
        End Set
    End Property

    Public Property Response() As GetDiagnosticsResponse
        Get
            Return _Response
        End Get
        Set
            _Response = Value
        End Set
    End Property

    ''' <summary>Result returned on completion, the file will be available on the CMS server</summary>
    Public Class GetDiagnosticsResponse

        <JsonProperty("fileName")>
        Public Property FileName() As String
    End Class

    Public Class GetDiagnosticsRequest

        <JsonProperty("location")>
        Public Property Location As String

        <JsonProperty("retries")>
        Public Property Retries As UInt32

        <JsonProperty("retryInterval")>
        Public Property RetryInterval As UInt32

        ''' <summary>
        ''' With no converter attribute, Newtonsoft.Json writes this in its default ISO 8601 form,
        ''' and an unset value serializes as DateTime.MinValue.
        ''' </summary>
        <JsonProperty("startTime")>
        Public Property StartTime As DateTime

        <JsonProperty("stopTime")>
        Public Property StopTime As DateTime
    End Class

    Public Sub New()
    End Sub

    Public Sub New(Data As List(Of Byte))
        DecodeBin(Data)
    End Sub

    ''' <summary>
    ''' Callers that send this result must expect Nothing rather than an empty list.
    ''' </summary>
    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin
        Return Nothing
    End Function

    ''' <summary>
    ''' Ignores Data entirely, including Nothing, and always reports success.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Return True
    End Function
End Class
