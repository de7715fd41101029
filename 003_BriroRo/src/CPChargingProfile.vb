''' <summary>
''' Holds one charging profile as JSON-mapped data and supplies the fields that
''' CPSetChargingProfile.EncodeBin writes in binary, mostly in declaration order. Its nested enums
''' go to JSON as member names through StringEnumConverter and to binary as their Byte values.
''' ChargingSchedule starts as Nothing and must be assigned before binary encoding, or EncodeBin
''' throws NullReferenceException.
''' </summary>
Public Class CPChargingProfile


    <Newtonsoft.Json.JsonProperty("chargingProfileId")>
    Public Property ChargingProfileId As UInt32

    ''' <summary>
    ''' This is left out of JSON when Nothing. The binary encoder writes 0 in that case, and it
    ''' converts a present value with CUInt, so a negative id raises OverflowException there.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("transactionId", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    Public Property TransactionId As Integer?

    <Newtonsoft.Json.JsonProperty("stackLevel")>
    Public Property StackLevel As Byte

    <Newtonsoft.Json.JsonProperty("chargingProfilePurpose")>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ChargingProfilePurpose As CHARGE_PROFILE_PURPOSE

    <Newtonsoft.Json.JsonProperty("chargingProfileKind")>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ChargingProfileKind As CHARGE_PROFILE_KIND

    ''' <summary>
    ''' JsonIgnore outranks JsonProperty under Newtonsoft's default opt-out member handling, so this
    ''' property and the two dates below are neither written nor read as JSON. They reach only the
    ''' binary form, where Nothing here becomes 0, the same byte as Daily.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("recurrencyKind", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property RecurrencyKind As CHARGE_PROFILE_RECURRENCY_KIND?


    <Newtonsoft.Json.JsonProperty("validFrom", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ValidFrom As DateTime?

    <Newtonsoft.Json.JsonProperty("validTo", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ValidTo As DateTime?

    <Newtonsoft.Json.JsonProperty("chargingSchedule")>
    Public Property ChargingSchedule As CPChargingSchedule

    ''' <summary>
    ''' These Byte values are what the binary encoders send, e.g. TxProfile goes out as 2, while
    ''' JSON carries the name instead.
    ''' </summary>
    Public Enum CHARGE_PROFILE_PURPOSE As Byte
        ChargePointMaxProfile = 0
        TxDefaultProfile = 1
        TxProfile = 2
    End Enum

    Public Enum CHARGE_PROFILE_KIND As Byte
        Absolute = 0
        Recurring = 1
        Relative = 2
    End Enum

    Public Enum CHARGE_PROFILE_RECURRENCY_KIND As Byte
        Daily = 0
        Weekly = 1
    End Enum

End Class
