' Holds process-wide shared state (logger, telnet servers, notifier, app version) and the port and
' channel enumerations; ShutDown resets the first card manager's channel before exit.
Imports NLog

Public Class Common

    Public Enum SERVICES_PORTS
        IO485 = 13000
    End Enum

    Public Enum CHANNELS
        RS485_0
        RS485_1
        RS485_2
        RS485_3
        RS485_4
        SERIAL_SERVER
    End Enum

    Public Shared Log As Logger
    Public Shared DorrerixTelnetSrv As TelnetServer
    Public Shared UserTelnetSrv As TelnetServer
    Public Shared RTNotifier As Notifier
    Public Shared AppVersion As String

    Public Shared Async Function ShutDown() As Task(Of Boolean)

        'Reset RS485 Card
        CardsManager.Managers.Item(0).ResetChannel()
        ' Waits two seconds after the reset before the task completes with True.
        Await Task.Delay(2000)
        Return True

    End Function

End Class
