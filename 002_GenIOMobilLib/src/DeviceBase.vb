''' <summary>
''' Base of the transport devices. It only holds the enums they share; each device declares its own
''' Name, State and change notification.
''' </summary>
Public MustInherit Class DeviceBase

    Public Enum STATES
        IDLE
        ONLINE
        [ERROR]
    End Enum

    ''' <summary>
    ''' Which side closed the connection: this program (LOCAL) or the peer (REMOTE).
    ''' </summary>
    Public Enum CLOSE_ORIGIN
        LOCAL
        REMOTE
    End Enum

End Class
