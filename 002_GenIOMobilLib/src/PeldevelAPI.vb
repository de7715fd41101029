' Drives a charge point through APIManager by keeping a queue of pending commands and sending the
' head of that queue, then waiting for its answer or timeout before moving on. Public Set methods
' only store parameters and enqueue; NextCommand builds the matching byte frame through the
' Get/Send methods when a command reaches the head. Answers and timeouts both go through
' CommandProcessed, which drops the head and sends the next entry. A one-second timer enqueues a
' state request while connected, and QLock guards the queue and running flag shared by the timer
' thread and answer handlers.
Imports System.Timers

Public Class PeldevelAPI

    Public Enum CONNECTION_TYPES As Byte
        MONOPHASIC = 0
        TRIPHASIC = 1
    End Enum

    ''' <summary>
    ''' Values 1 to 6 are sent as the first frame byte and read back from byte 1 of answers; 100 and
    ''' 101 exist only in the queue, where NextCommand turns them into TOGGLE_CHARGING with mode ON
    ''' or OFF.
    ''' </summary>
    Public Enum COMMANDS As Integer
        GET_STATE = 1
        TOGGLE_CHARGING = 2
        GET_CALENDAR = 3
        SET_CALENDAR = 4
        GET_SETTINGS = 5
        SET_SETTINGS = 6
        TOGGLE_CHARGING_ON = 100
        TOGGLE_CHARGING_OFF = 101
    End Enum

    <Flags>
    Enum STATES
        PARADO = 0
        DISPONIBLE = 1
        CARGANDO = 2
        CALENDARIO_OFF = 3
        SIN_POTENCIA = 4
        ''' <summary>
        ''' Has no explicit value, so it takes 5, one above SIN_POTENCIA.
        ''' </summary>
        [ERROR]
        NO_DISPONIBLE = 100
    End Enum

    Enum MODES
        [OFF] = 0
        ''' <summary>
        ''' Implicitly 1; ToggleCharging sends the mode as a raw byte.
        ''' </summary>
        [ON]
    End Enum

    Public WithEvents APIMgr As APIManager
    Public Property IsConnected As Boolean = False
    Public Property ParConnection As CONNECTION_TYPES
    Public Property ParCompanyPower As Single
    Public Property ParMaxPower As Byte
    Public Property ParCalendar As List(Of String)

    Public Property CPSetup As ChargePointSetup

    Public Event OnCommandFailed(ByVal Sender As Object, ByVal Data As List(Of Byte))
    Public Event OnCommandTimeout(Sender As Object)
    Public Event OnCommandCompleted(ByVal Sender As Object, ByVal Command As COMMANDS)

    Public Event OnCalendarReceived(ByVal Sender As Object, ByVal Data As List(Of String))
    Public Event OnStateReceived(ByVal Sender As Object, ByVal State As STATES, ByVal ErrorCode As Integer, ByVal ChargingTime As Long, ByVal CurrentTimer As Date)
    Public Event OnSettingsReceived(ByVal Sender As Object, ByVal Setup As ChargePointSetup)

    Public Event OnCalendarSent(ByVal Sender As Object)
    Public Event OnSettingsSent(ByVal Sender As Object)
    Public Event OnToggleSent(ByVal Sender As Object)

    ''' <summary>
    ''' The head entry is the command in flight; AddCommand rejects duplicates, so each value
    ''' appears at most once.
    ''' </summary>
    Private QCommands As New List(Of COMMANDS)
    Private IsRunningCommand As Boolean = False
    ' The poll timer and the device answers run on different threads; both change the queue.
    Private ReadOnly QLock As New Object
    Private PollTimer As Timer

    Sub New()
        ' AutoReset makes it fire every 1000 ms once started; it stays disabled until
        ' StartPolling, and AddCommand reads Enabled to decide whether to send at once.
        PollTimer = New Timer(1000)
        PollTimer.AutoReset = True
        PollTimer.Enabled = False
        AddHandler PollTimer.Elapsed, AddressOf OnElapsedPolltime
    End Sub


    Public Sub SetDevice(ByVal Dev As IDevice)
        ' Each call builds a new manager; because the field is WithEvents, the Handles clauses
        ' move to the new instance.
        APIMgr = New APIManager With {.BoardId = &H76D}
        APIMgr.SetDevice(Dev)
    End Sub

    ''' <summary>
    ''' Frame is the command byte, then the local clock as year minus 2000, month, day, hour,
    ''' minute, second and weekday; a Sunday at 14:05:09 ends in 14, 5, 9, 7.
    ''' </summary>
    Public Function GetStatus() As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.GET_STATE)    'Command
        Lst.Add(Date.Now.Year Mod 2000)
        Lst.Add(Date.Now.Month)
        Lst.Add(Date.Now.Day)
        Lst.Add(Date.Now.Hour)
        Lst.Add(Date.Now.Minute)
        Lst.Add(Date.Now.Second)
        Dim DW As Integer = Date.Now.DayOfWeek
        ' DayOfWeek numbers Sunday as 0; moving it to 7 gives Monday 1 through Sunday 7.
        If DW = 0 Then DW = 7
        Lst.Add(DW)
        Return APIMgr.SendCommand(Lst)
    End Function

    Public Function ToggleCharging(Mode As MODES) As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.TOGGLE_CHARGING)    'Command
        Lst.Add(Mode)
        Return APIMgr.SendCommand(Lst)
    End Function

    Public Function GetCalendar() As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.GET_CALENDAR)    'Command
        Return APIMgr.SendCommand(Lst)
    End Function

    ''' <summary>
    ''' Only stores the calendar and enqueues; SendCalendar reads ParCalendar when the command
    ''' reaches the head, and True is returned whatever happens later.
    ''' </summary>
    Public Function SetCalendar(Calendar As List(Of String)) As Boolean
        ParCalendar = Calendar
        AddCommand(COMMANDS.SET_CALENDAR)
        Dim Lst As New List(Of Byte)
        Return True
    End Function

    Public Function GetSettings() As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.GET_SETTINGS)    'Command
        Return APIMgr.SendCommand(Lst)
    End Function

    ''' <summary>
    ''' The queued command reads these properties at send time, so a second call before sending
    ''' overwrites the values and, being a duplicate, adds no second entry.
    ''' </summary>
    Public Function SetSettings(ByVal Connection As CONNECTION_TYPES, ByVal CompanyPower As Single, ByVal MaxPower As Byte) As Boolean
        ParConnection = Connection
        ParCompanyPower = CompanyPower
        ParMaxPower = MaxPower
        AddCommand(COMMANDS.SET_SETTINGS)
        Return True
    End Function

    Public Function SendSettings(ByVal Connection As CONNECTION_TYPES, ByVal CompanyPower As Single, ByVal MaxPower As Byte) As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.SET_SETTINGS)    'Command
        Lst.Add(Connection)
        ' Company power goes as thousandths in a 4-byte integer in platform byte order, e.g. 3.45
        ' becomes 3450.
        Lst.AddRange(BitConverter.GetBytes( CInt( CompanyPower * 1000)))
        Lst.Add(MaxPower)
        Return APIMgr.SendCommand(Lst)
    End Function


    ''' <summary>
    ''' Each calendar string is packed into one 4-byte word, with character 0 tested for bit 0 up to
    ''' character 23 for bit 23; each string needs at least 24 characters or Substring throws.
    ''' </summary>
    Public Function SendCalendar(ByVal Calendar As List(Of String)) As Boolean
        Dim Lst As New List(Of Byte)
        Lst.Add(COMMANDS.SET_CALENDAR)    'Command
        For Each CalDay In Calendar
            Dim UiDay As UInteger = 1
            Dim UnDay As UInteger = 0
            Dim icH As Integer = 0
            Do
                If CalDay.Substring(icH, 1) = &H1 Then
                    UnDay = UnDay Or UiDay
                End If
                UiDay = UiDay << 1
                icH += 1
            Loop Until icH > 23
            Lst.AddRange(BitConverter.GetBytes(UnDay))
        Next
        Return APIMgr.SendCommand(Lst)
    End Function

    Private Sub API_OnAPIAnswer(ByVal Sender As Object, ByVal Data As List(Of Byte)) Handles APIMgr.OnAPIAnswer
        ' A first byte of &H15 marks a rejected command; the whole frame goes to listeners and the
        ' queue still advances below.
        If Data(0) = &H15 Then
            RaiseEvent OnCommandFailed(Me, Data)
        Else
            Dim Answer As COMMANDS = Data(1)
            Console.WriteLine($"Receive Answer to {CType(Data(1), COMMANDS)}")
            Select Case Answer
                Case COMMANDS.GET_CALENDAR
                    Dim Calendar As New List(Of String)
                    Dim icP As Integer = 0
                    ' The calendar answer holds seven 4-byte words from offset 2; each word's low
                    ' 24 bits become a string of "1"/"0", bit 0 first, so a word of 3 yields "11"
                    ' followed by 22 zeros.
                    Do
                        Dim DayState As String = ""
                        Dim UnDay As UInteger = BitConverter.ToUInt32(Data.ToArray, 2 + icP * 4)
                        Dim uiH As Integer = 1
                        Dim icH As Integer = 0
                        Do
                            If (UnDay And uiH) <> 0 Then
                                DayState += "1"
                            Else
                                DayState += "0"
                            End If
                            uiH = uiH << 1
                            icH += 1
                        Loop Until icH > 23
                        Calendar.Add(DayState)
                        icP += 1
                    Loop Until icP > 6
                    RaiseEvent OnCalendarReceived(Me, Calendar)
                Case COMMANDS.GET_STATE
                    Dim CurrentTimer As Date
                    Try
                        ' Bytes 8 to 13 hold year minus 2000 through second; an invalid date or a
                        ' short frame throws and the fixed fallback date is used.
                        CurrentTimer = New DateTime(Data(8) + 2000, Data(9), Data(10), Data(11), Data(12), Data(13))
                    Catch
                        CurrentTimer = New Date(2021, 1, 1, 0, 0, 0)
                    End Try
                    Console.WriteLine($"Punt Time {CurrentTimer}")
                    ' Byte 2 is the state, byte 3 the error code, bytes 4 to 7 the charging time
                    ' as an unsigned 32-bit value.
                    RaiseEvent OnStateReceived(Me, CType(Data(2), STATES), Data(3), BitConverter.ToUInt32(Data.ToArray, 4), CurrentTimer)
                Case COMMANDS.SET_CALENDAR
                    RaiseEvent OnCalendarSent(Me)
                Case COMMANDS.TOGGLE_CHARGING
                    RaiseEvent OnToggleSent(Me)
                Case COMMANDS.SET_SETTINGS
                    RaiseEvent OnSettingsSent(Me)
                Case COMMANDS.GET_SETTINGS
                    CPSetup = New ChargePointSetup
                    CPSetup.Serial = ""
                    CPSetup.Version = 0
                    CPSetup.Product = ""

                    ' Layout: byte 2 connection, bytes 3 to 6 company power in thousandths, byte 7
                    ' max power, bytes 8 and 9 Pin, then '#'-separated text of serial, version and
                    ' product.
                    CPSetup.Connection = Data(2)
                    CPSetup.CompanyPower = CSng(BitConverter.ToUInt32(Data.ToArray, 3)) / 1000
                    CPSetup.MaxPower = Data(7)
                    CPSetup.Pin = BitConverter.ToUInt16(Data.ToArray, 8)

                    ' Split always returns at least one element, so Serial is always taken from
                    ' the text even when it is empty.
                    Dim sd() As String = System.Text.Encoding.Default.GetString(Data.ToArray.Skip(10).ToArray).Split("#")
                    If sd.Count >= 1 Then
                        CPSetup.Serial = sd(0)
                    End If
                    If sd.Count >= 2 Then
                        ' The en-US culture makes '.' the decimal separator whatever the machine
                        ' culture is.
                        CPSetup.Version = Single.Parse(sd(1), Globalization.NumberStyles.Float, New System.Globalization.CultureInfo("en-US"))
                    End If
                    If sd.Count >= 3 Then
                        CPSetup.Product = sd(2)
                    End If

                    RaiseEvent OnSettingsReceived(Me, CPSetup)

            End Select
        End If
        ' Runs for failures as well as successes, so every answer frees the queue for the next
        ' command.
        RaiseEvent OnCommandCompleted(Me, Data(1))
        CommandProcessed()
    End Sub
    ''' <summary>
    ''' A timed-out command is dropped, not retried, because CommandProcessed removes the head.
    ''' </summary>
    Private Sub APIMgr_OnTimeout(ByVal Sender As Object) Handles APIMgr.OnTimeout
        RaiseEvent OnCommandTimeout(Me)
        CommandProcessed()
    End Sub


    ''' <summary>
    ''' AddCommand sends nothing here because the timer is still off, so NextCommand is called
    ''' explicitly after starting it.
    ''' </summary>
    Public Sub StartPolling()
        ResetCommands()
        AddCommand(COMMANDS.GET_SETTINGS)
        PollTimer.Start()
        SyncLock QLock
            NextCommand()
        End SyncLock
    End Sub

    Public Sub StopPolling()
        PollTimer.Stop()
        ResetCommands()
    End Sub

    ''' <summary>
    ''' Clearing the running flag means a late answer or timeout removes nothing, though
    ''' CommandProcessed still calls NextCommand.
    ''' </summary>
    Public Sub ResetCommands()
        SyncLock QLock
            IsRunningCommand = False
            QCommands.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends at once only while polling, with nothing in flight and the new entry alone in the
    ''' queue; otherwise it waits for CommandProcessed.
    ''' </summary>
    Public Sub AddCommand(ByVal Command As COMMANDS)
        SyncLock QLock
            If Not QCommands.Contains(Command) Then
                QCommands.Add(Command)
                If PollTimer.Enabled Then
                    If Not IsRunningCommand Then
                        If QCommands.Count = 1 Then
                            NextCommand()
                        End If
                    End If
                End If
            End If
        End SyncLock
    End Sub

    Private Sub NextCommand()
        ' While disconnected nothing is sent and the queue keeps its entries. Callers hold QLock.
        If IsConnected Then
            If QCommands.Count > 0 Then
                ' Stays set until CommandProcessed, which uses it to decide whether the head may
                ' be removed.
                IsRunningCommand = True
                Console.WriteLine($"Send Command {QCommands.Item(0)}")
                Select Case QCommands.Item(0)
                    Case COMMANDS.GET_STATE
                        GetStatus()
                    Case COMMANDS.TOGGLE_CHARGING_ON
                        ToggleCharging(MODES.ON)
                    Case COMMANDS.TOGGLE_CHARGING_OFF
                        ToggleCharging(MODES.OFF)
                    Case COMMANDS.GET_CALENDAR
                        GetCalendar()
                    Case COMMANDS.GET_SETTINGS
                        GetSettings()
                    Case COMMANDS.SET_SETTINGS
                        SendSettings(ParConnection, ParCompanyPower, ParMaxPower)
                    Case COMMANDS.SET_CALENDAR
                        SendCalendar(ParCalendar)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called from both the answer and timeout handlers, under the lock, so removal and the next
    ''' send happen as one step.
    ''' </summary>
    Private Sub CommandProcessed()
        SyncLock QLock
            If IsRunningCommand Then
                If QCommands.Count > 0 Then
                    ' Remove deletes the first matching value, which is the head because entries
                    ' are unique.
                    QCommands.Remove(QCommands.Item(0))
                    IsRunningCommand = False
                End If
            End If

            NextCommand()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a timer thread each second; because duplicates are rejected, at most one GET_STATE
    ''' waits in the queue.
    ''' </summary>
    Private Sub OnElapsedPolltime(ByVal source As Object, ByVal e As ElapsedEventArgs)
        If IsConnected Then
            AddCommand(COMMANDS.GET_STATE)
        End If
    End Sub
End Class
