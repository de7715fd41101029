''' <summary>
''' Holds the limits of one profile. CPSetChargingProfile.EncodeBin writes it after the profile
''' header: duration, start, rate unit, minimum rate, then each period in list order.
''' </summary>
Public Class CPChargingSchedule


    <Newtonsoft.Json.JsonProperty("duration", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property Duration As UInt32?

    <Newtonsoft.Json.JsonProperty("startSchedule", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property StartSchedule As DateTime?

    <Newtonsoft.Json.JsonProperty("chargingRateUnit")>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ChargingRateUnit As CHARGING_RATE_UNIT

    ''' <summary>
    ''' This list must be non-Nothing and hold at most 255 entries, because the binary count is
    ''' written as one byte through CByte.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("chargingSchedulePeriod")>
    Public Property ChargingSchedulePeriod As List(Of CPChargingSchedulePeriod)

    ''' <summary>
    ''' Like Duration and StartSchedule, this is JSON-ignored. In binary, CUInt rounds half to even,
    ''' so 6.5 goes out as 6, and Nothing goes out as 0.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("minChargingRate", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property MinChargingRate As Single?

    Public Enum CHARGING_RATE_UNIT As Byte
        W = 0
        A = 1
    End Enum

End Class
