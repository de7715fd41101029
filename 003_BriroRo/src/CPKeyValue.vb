Imports Newtonsoft.Json

''' <summary>
''' A configuration key with its value, as GetConfiguration answers it.
''' </summary>
Public Class CPKeyValue
    ''' <summary>
    ''' The OCPP 1.6 configuration keys in the order of the specification, and the vendor key
    ''' SetupModel. On the bus a key travels as one byte, its value here.
    ''' </summary>
    Public Enum KEY_REQUESTED As Byte
        AllowOfflineTxForUnknownId
        AuthorizationCacheEnabled
        AuthorizeRemoteTxRequests
        BlinkRepeat
        ClockAlignedDataInterval
        ConnectionTimeOut
        ConnectorPhaseRotation
        ConnectorPhaseRotationMaxLength
        GetConfigurationMaxKeys
        HeartbeatInterval
        LightIntensity
        LocalAuthorizeOffline
        LocalPreAuthorize
        MaxEnergyOnInvalidId
        MeterValuesAlignedData
        MeterValuesAlignedDataMaxLength
        MeterValuesSampledData
        MeterValuesSampledDataMaxLength
        MeterValueSampleInterval
        MinimumStatusDuration
        NumberOfConnectors
        ResetRetries
        StopTransactionOnEVSideDisconnect
        StopTransactionOnInvalidId
        StopTxnAlignedData
        StopTxnAlignedDataMaxLength
        StopTxnSampledData
        StopTxnSampledDataMaxLength
        SupportedFeatureProfiles
        SupportedFeatureProfilesMaxLength
        TransactionMessageAttempts
        TransactionMessageRetryInterval
        UnlockConnectorOnEVSideDisconnect
        WebSocketPingInterval
        LocalAuthListEnabled
        LocalAuthListMaxLength
        SendLocalListMaxLength
        ReserveConnectorZeroSupported
        ChargeProfileMaxStackLevel
        ChargingScheduleAllowedChargingRateUnit
        ChargingScheduleMaxPeriods
        ConnectorSwitch3to1PhaseSupported
        MaxChargingProfilesInstalled
        SetupModel
    End Enum

    <JsonProperty("key")>
    Public Property Key As String

    <JsonProperty("readonly")>
    Public Property [Readonly] As Boolean

    <JsonProperty("value", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Value As String
End Class
