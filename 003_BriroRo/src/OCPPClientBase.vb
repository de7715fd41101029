''' <summary>
''' Holds, as this base class's only state, a list of OCPP message action names.
''' </summary>
Public Class OCPPClientBase

    ''' <summary>
    ''' Each instance builds its own list of 28 names, visible only within this assembly; list order
    ''' sets positions, so IndexOf("Reset") returns 13.
    ''' </summary>
    Friend EncodedCommands As New List(Of String) From {"Heartbeat", "Authorize", "StartTransaction", "StopTransaction", "BootNotification", "DiagnosticsStatusNotification", "FirmwareStatusNotification", "MeterValues", "StatusNotification", "ChangeAvailability", "ChangeConfiguration", "RemoteStartTransaction", "RemoteStopTransaction", "Reset", "UnlockConnector", "TriggerMessage", "ReserveNow", "GetConfiguration", "CancelReservation", "SetChargingProfile", "ClearChargingProfile", "SendLocalList", "GetLocalListVersion", "GetDiagnostics", "UpdateFirmware", "ClearCache", "GetCompositeSchedule", "DataTransfer"}


End Class
