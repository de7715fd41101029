''' <summary>
''' Contract for a device that connects, writes text or bytes, closes, and reports incoming bytes
''' and connection errors through events.
''' </summary>
Public Interface IDevice

    Function Connect() As Boolean
    Function Write(ByVal Data As String) As Boolean
    Function Write(ByVal Bytes As Byte()) As Boolean
    Function Close() As Boolean
    Event ConnectionError(ByVal Sender As Object)
    ReadOnly Property IsConnected As Boolean
    Event IncommingData(ByVal Data As List(Of Byte))

End Interface
