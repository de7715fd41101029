''' <summary>
''' Holds one schedule period, which the binary encoder sends as 7 bytes: UInt32 StartPeriod, Limit
''' rounded to UShort, and NumberPhases or 0.
''' </summary>
Public Class CPChargingSchedulePeriod


    <Newtonsoft.Json.JsonProperty("startPeriod")>
    Public Property StartPeriod As UInt32


    <Newtonsoft.Json.JsonProperty("limit")>
    Public Property Limit As Single

    <Newtonsoft.Json.JsonProperty("numberPhases", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property NumberPhases As Byte?

End Class
