' Carries one status snapshot: an IP, two point counts, three power figures, a status value and a
' notification text.
Imports MasterSlaveInterface.GalroroStatus

Public Class GalroroStatus
    Public Enum SLAVE_STATUS
        UNKNOWN
        RUNNING
        FAILED
    End Enum
    Public Property Ip As String
    Public Property TotalPoints As Integer
    Public Property PointsOnCharge As Integer
    Public Property MaxPower As Single
    Public Property GrantedPower As Single
    Public Property ConsumedPower As Single
    ''' <summary>
    ''' When serialized with Newtonsoft.Json, Status is written as its enum name, such as "RUNNING",
    ''' rather than as an integer.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Status As SLAVE_STATUS
    Public Property MsgNotification As String
End Class
