''' <summary>
''' Charge point settings, set from the configuration section CPTunning at start.
''' </summary>
Public Class CPTunning
    ''' <summary>Seconds a connector waits for the car</summary>
    Public Shared AwaitCarReponse As Integer
    ''' <summary>Seconds between meter values, sent to each point after its boot</summary>
    Public Shared MeterValueSampleInterval As Integer
    Public Shared RegisterAllEvents As Boolean
    Public Shared MeterValueLowLevelUseMA As Boolean
End Class
