''' <summary>
''' An OCPP 1.6 command. The COMMANDS values follow OCPPClientBase.EncodedCommands: the same number
''' is the command byte on the RS485 bus, and the name is stored in Events.Event.
''' </summary>
Public Interface IOCPPCommand
    Enum COMMANDS As Integer
        HEARTBEAT = 0
        AUTHORIZE = 1
        START_TRANSACTION = 2
        STOP_TRANSACTION = 3
        BOOT_NOTIFICATION = 4
        DIAGNOSTIC_STATUS = 5
        FIRMWARE_STATUS = 6
        METER_VALUES = 7
        STATUS_NOTIFICATION = 8
        CHANGE_AVAILABILITY = 9
        CHANGE_CONFIG = 10
        REMOTE_START = 11
        REMOTE_STOP = 12
        RESET = 13
        UNLOCK = 14
        TRIGGER_MESSAGE = 15
        RESERVE_NOW = 16
        GET_CONFIGURATION = 17
        CANCEL_RESERVATION = 18
        SET_CHARGING_PROFILE = 19
        CLEAR_CHARGING_PROFILE = 20
        SEND_LOCAL_LIST = 21
        GET_LOCAL_LIST_VERSION = 22
        GET_DIAGNOSTICS = 23
        UPDATE_FIRMWARE = 24
        CLEAR_CACHE = 25
        GET_COMPOSITE_SCHEDULE = 26
        DATA_TRANSFER = 27
        UNKNOWN = 255
    End Enum
    ReadOnly Property OCPPCommand As COMMANDS
    Property TicketId As String
    Function EncodeBin() As List(Of Byte)
    Function DecodeBin(Data As List(Of Byte)) As Boolean
End Interface
