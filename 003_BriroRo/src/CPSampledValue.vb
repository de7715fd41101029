''' <summary>
''' One sampled meter reading. Every enum here serializes through StringEnumConverter as its member
''' name exactly as spelled, e.g. Current_Export or L1_N, so renaming a member changes the JSON
''' text.
''' </summary>
Public Class CPSampledValue

    ''' <summary>
    ''' Kept as text; no numeric parsing or unit scaling happens in this class.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("value")>
    Public Property Value As String


    ''' <summary>
    ''' Null optional fields are left out of the JSON entirely rather than written as null.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("context", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Context As READING_CONTEXT?

    <Newtonsoft.Json.JsonProperty("format", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Format As VALUE_FORMAT?

    <Newtonsoft.Json.JsonProperty("measurand", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Measurand As MEASURANDS?

    <Newtonsoft.Json.JsonProperty("phase", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Phase As PHASES?

    <Newtonsoft.Json.JsonProperty("location", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Location As LOCATIONS?

    <Newtonsoft.Json.JsonProperty("unit", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Unit As UNITS?
    ''' <summary>
    ''' The numbers matter only when reading an integer, which StringEnumConverter accepts by
    ''' default, so 1 reads as SignedData.
    ''' </summary>
    Public Enum VALUE_FORMAT As Byte
        Raw = 0
        SignedData = 1
    End Enum

    ''' <summary>
    ''' Values run 0–21 without gaps. Inserting a member shifts every later number.
    ''' </summary>
    Public Enum MEASURANDS As Byte
        Current_Export = 0 'Instantaneous current flow from the Charge Point
        Current_Import = 1 'Instantaneous current flow to the Charge Point.
        Current_Offered = 2 'Maximum current offered to the EV
        Energy_Active_Export_Register = 3 'Numerical value read from the "active electrical energy" register of the (most authorative) electrical meter measuring energy exported(sent) to the grid.
        Energy_Active_Import_Register = 4 'Numerical value read from the "active electrical energy" register of the (most authorative) electrical meter measuring energy imported(received) from the grid supply.
        Energy_Reactive_Export_Register = 5 'Numerical value read from the "reactive electrical energy" register of the (most authoritive) electrical meter measuring energy exported(sent) to the grid.
        Energy_Reactive_Import_Register = 6 'Numerical value read from the "reactive electrical energy" register of the (most authoritive) electrical meter measuring energy imported(received) from the grid supply.
        Energy_Active_Export_Interval = 7 'Numerical value read from the "active electrical energy" register of the most authorative electrical meter measuring energy exported(sent) to the grid, since the previous reading.For fixed parameters( x- Minutes) intervals(this is a continuous measurement by definition A Charge Point MAY only support Energy(.Import| .Export)(.Active|.Reactive).Interval, and not support Energy(.Import| .Export)(.Active[.Reactive.Register
        Energy_Active_Import_Interval = 8 ' Numerical value read from the "active electrical energy" register of the most authorative electrical meter measuring energy imported(received) from the grid supply, since the previous reading.  For fixed parameters( x- Minutes) intervals(this is a continuous measurement by definition A Charge Point MAY only support Energy(.Import| .Export)(.Active|.Reactive).Interval, and not support Energy(.Import| .Export)(.Active [.Reactive .Register
        Energy_Reactive_Export_Interval = 9 'Numerical value read from the "reactive electrical energy" register of the most authoritive electrical meter measuring energy exported(sent) to the grid, since the previous reading.  For fixed parameters( x- Minutes) intervals(this is a continuous measurement by definition A Charge Point MAY only support Energy(.Import| .Export)(.Active|.Reactive).Interval, and not support Energy(.Import| .Export)(.Active [.Reactive .Register
        Energy_Reactive_Import_Interval = 10 'Numerical value read from the "reactive electrical energy" register of the most authoritive electrical meter measuring energy imported(received) from the grid supply, since the previous reading.  For fixed parameters( x- Minutes) intervals(this is a continuous measurement by definition A Charge Point MAY only support Energy(.Import| .Export)(.Active|.Reactive).Interval, and not support Energy(.Import| .Export)(.Active [.Reactive .Register
        Frequency = 11 'Instantaneous reading of powerline frequency.
        Power_Active_Export = 12 'Instantaneous active power exported by Charge Point.
        Power_Active_Import = 13 'Instantaneous active power imported by Charge Point.
        Power_Factor = 14 'Instantaneous power factor of total energy flow.
        Power_Offered = 15
        Power_Reactive_Export = 16 'Instantaneous reactive power exported by Charge Point.
        Power_Reactive_Import = 17 'Instantaneous reactive power imported by Charge Point.
        RPM = 18 'Fan speed in RPM.
        SoC = 19 'State of charge of charging vehicle in percentage.
        Temperature = 20 'Temperature reading inside Charge Point.
        Voltage = 21 'Instantaneous reading of supply voltage.
    End Enum

    ''' <summary>
    ''' An absent Unit is simply omitted from JSON. Nothing here substitutes one of the members
    ''' marked Default.
    ''' </summary>
    Public Enum UNITS As Byte
        Wh = 0 'Watt-hours(energy).  Default.
        kWh = 1 'kiloWatt-hours(energy).
        varh = 2 'Var-hours(reactive energy).  Default
        kvarh = 3 'kilovar-hours(reactive energy).
        W = 4 'Watts(power)
        kW = 5 ' kilowatts(power).
        VA = 6 'Volt-amperes(apparent power).  Default.
        kVA = 7 'kilovolt-amperes(apparent power).
        var = 8 'Vars(reactive power).
        kvar = 9 'kilovars(reactive power).
        A = 10 'Amperes (RMS).  Default.
        V = 11 'Volts (RMS).  Default.
        Celsius = 12 'Degrees Celsius.
        Fahrenheit = 13 'Degrees Fahrenheit.
        K = 14 'Degrees Kelvin.
        Percent = 15 'Percentage.
    End Enum

    ''' <summary>
    ''' Members are ordered by name, not by when in a transaction the reading is taken.
    ''' </summary>
    Public Enum READING_CONTEXT As Byte
        Interruption_Begin = 0 'Value taken at the begin of an interruption.
        Interruption_End = 1 'Value take at the end of an interruption.
        Other = 2 'Value for any other situations.
        Sample_Clock = 3 'Value taken at clock aligned interval.
        Sample_Periodic = 4 'Value taken as periodic sample relative to start time of transaction.
        Transaction_Begin = 5 'Value taken at start of transaction.
        Transaction_End = 6 'Value taken at end of transaction.
        Trigger = 7 'Value taken in response to TriggerMessage.req
    End Enum

    Public Enum LOCATIONS As Byte
        Body = 0 'Measurement taken in the body of the charge point, e.g.the internal temperature of the Charge Point.
        Cable = 1 'Measurement taken in the cable between the Charge Point and the EV.
        EV = 2 'Measurement inside the EV.
        Inlet = 3 'Measurement taken at the connector of the Charge Point onto which the (EV side) cable is connected.
        Outlet = 4 'Measurement taken by a sensor inside the Charge Point at a closer distance to the connector onto which the EV(side) cable is connected.
    End Enum

    Public Enum PHASES As Byte
        L1 = 0 'Measured on L1
        L2 = 1 'Measured on L2
        L3 = 2 'Measured on L3
        N = 3 'Measured on neutral(Vrms with respect to earth)
        L1_N = 4
        L2_N = 5
        L3_N = 6
        L1_L2 = 7
        L2_L3 = 8
        L3_L1 = 9
    End Enum

End Class
