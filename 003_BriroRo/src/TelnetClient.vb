Option Explicit On

Imports System.Net.Sockets
Imports System.IO
Imports GenIOMobilLib
Imports NLog


''' <summary>
''' A telnet console session over one accepted socket. It reads text lines and runs them through a
''' menu state machine in UIProcess. It also registers as a card subscriber on the serial server
''' channel, so cards routed to it arrive through ProcessCard. Typed commands and card answers are
''' the two inputs that move UIState, BMUpdater.UpdState and LinuxUpdater.UpdState forward. All
''' writes to the telnet client are asynchronous, and their completion errors are dropped.
''' </summary>
Public Class TelnetClient
    Implements ICardSubscriptor

    ''' <summary>
    ''' Used as the CPId of the file-info, data-block and do-update cards, which are sent once per
    ''' step. The per-point polls sent by SendCommandFirstPoint and SendCommandNextPoint carry the
    ''' point's own Setup.Id instead.
    ''' </summary>
    Public Const BROADCAST_ADDRESS As Byte = 0
    ''' <summary>
    ''' Converted with Chr and placed as the first character of every SUI command payload built in
    ''' UIProcess, ahead of the typed text.
    ''' </summary>
    Public Const SUI_CMD As Byte = 20
    ''' <summary>
    ''' The current console screen. UIProcess reads it to decide what an entered line means, and
    ''' UIShow reads it to decide what to paint. States with no case in UIShow, such as SELECT_CP,
    ''' SELECT_POINTS, CONFIRM_SELECTED_POINTS and IDLE, paint nothing there.
    ''' </summary>
    Public Enum UI_STATES
        WELCOME = 0
        SUI = 1
        SELECT_CP = 2
        SUI_PROMPT = 3
        UPDATE_FIRM = 4
        UPDATE_FIRM_LINUX = 5
        IDLE = 6
        SELECT_POINTS = 7
        CONFIRM_SELECTED_POINTS = 8
        WAIT_ANSWER_STM = 9
        SELECT_SUI_CP = 10
        STM_COMMANDS = 11
    End Enum

    ''' <summary>
    ''' Stored in UpdateType when menu choice 5 to 9 is taken. The confirmation step and ProcessCard
    ''' use it to route update answers to UpdateFirmwareBM or UpdateFirmwareLinux.
    ''' </summary>
    Public Enum UPDATER_TYPES
        BARE_METAL = 0                                          'UpdaterBareMetal
        LINUX = 1                                               'Update Files by Transferring It via UDP to CP's Socket
    End Enum

    Private _IsConnected As Boolean
    Public Channel As Socket = Nothing
    Private Const BUFFER_SIZE As Integer = 1024
    ''' <summary>
    ''' The VB upper bound makes this array 1025 elements long. Receives only fill the first 1024,
    ''' and OnChannelRead clears those before each new receive.
    ''' </summary>
    Private Buffer(BUFFER_SIZE) As Byte
    ''' <summary>
    ''' Calls PollSocket every 5 seconds, so a remote close is noticed even while the receive is
    ''' still pending.
    ''' </summary>
    Private tmrPollSocket As Threading.Timer
    Public Property BMUpdater As New BaremetalUpdater
    Public Property LinuxUpdater As New LinuxUpdater

    Private UIState As UI_STATES
    ''' <summary>
    ''' Collects received text until a carriage return completes a command. Any tail after the last
    ''' CR stays here for the next read.
    ''' </summary>
    Private UICommand As String = ""
    ''' <summary>
    ''' Set in the SELECT_CP branch and read by the SUI branches and UIShow. Those states are only
    ''' entered after this lookup found a point.
    ''' </summary>
    Private SelectedSUIChargePoint As ChargePoint

    Public Event OnSocketClosed(ByVal Sender As Object)
    Public Event OnIdCardReceived(ByVal Sender As Object, ByVal Card As CardDeviceId)
    Public Event OnDisconnected(ByVal Sender As Object)
    Public Event OnCardReceived(ByVal Sender As Object, ByVal Data As List(Of Byte))
    Public Event OnCardAnswerReceived(ByVal Sender As Object, ByVal Card As CardAnswer)

    Private AnyPoints As Boolean = False
    ''' <summary>
    ''' The charge points chosen for the running update. It is filled when an update profile is
    ''' selected, narrowed by the Y/N walk and by RemovePointsOnError, and indexed by CurrentCP
    ''' while polling.
    ''' </summary>
    Private PointsToUpdate As New List(Of ChargePoint)
    ''' <summary>
    ''' Points to drop are collected here and removed in one pass afterwards. This way
    ''' PointsToUpdate never changes while it is being walked by index.
    ''' </summary>
    Private PointsToRemove As New List(Of ChargePoint)
    ''' <summary>
    ''' Cursor for the Y/N selection walk. It is separate from CurrentCP, which tracks the point
    ''' being polled during an update.
    ''' </summary>
    Private IndexPointToUpdate As Integer = 0
    ''' <summary>
    ''' Index into PointsToUpdate of the point whose answer is expected next. After the last point,
    ''' SendCommandNextPoint leaves it equal to the list count.
    ''' </summary>
    Private CurrentCP As Integer
    Private UpdateType As UPDATER_TYPES

    Private Dev As GenIODevice
    ''' <summary>
    ''' Dev and UpdSec are only set during an STM upload. Because UpdSec is declared WithEvents, its
    ''' state, progress, timeout and finish events reach the handlers near the end of the class.
    ''' </summary>
    Private WithEvents UpdSec As SectionUploadProcess
    Private Const SECTION_TO_UPLOAD As Integer = 0


    ''' <summary>
    ''' Returns the same value that every card built in this class sets as .Owner. Start compares it
    ''' with the Ids of the subscribers already registered.
    ''' </summary>
    Public ReadOnly Property Id As Byte Implements ICardSubscriptor.Id
        Get
            Return Card.GALRORO_OWNER
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
    End Property

    Protected ReadOnly Property MyInstall As Installation
        Get
            ' Looked up again on every access, so a change of
            ' InstallationsManager.CurrentInstallation is seen by the next menu action.
            Return InstallationsManager.Installations(InstallationsManager.CurrentInstallation)
        End Get
    End Property


    ''' <summary>
    ''' Call this only after Channel holds the accepted socket. It either rejects the session and
    ''' closes the socket, or it registers for cards, paints the welcome menu, starts the 5-second
    ''' poll timer and begins the receive loop that OnChannelRead keeps re-arming.
    ''' </summary>
    Public Sub Start()
        Globals.Log = LogManager.GetCurrentClassLogger                  'Log in this file is GenIOMobilLib's Globals.Log
        Dim Manager = CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER)   'Nothing in the per-channel mode: no board, no console
        If Manager Is Nothing OrElse Manager.Subscriptors.Any(Function(s) s.Id = Id) Then 'Answers go to Id 254: one session at a time
            SendLine(If(Manager Is Nothing, "No serial server link (per-channel mode): the console is not available.", "Another console session is open. Try again later."))
            ' A rejected session never registers and never starts the timer. OnSocketClosed is
            ' raised here, but OnDisconnected is not, unlike in Stop.
            Channel.Shutdown(SocketShutdown.Both)
            Channel.Close()
            RaiseEvent OnSocketClosed(Me)
            Return
        End If
        ' OnChannelRead checks this flag before starting the next receive.
        _IsConnected = True
        Manager.Register(Me)
        UIShow()                                                        'Paint the User
        ' The timer passes the socket itself as state to PollSocket. The first check runs after 5
        ' s and then every 5 s.
        tmrPollSocket = New Threading.Timer(Sub(state) PollSocket(CType(state, Socket)), Channel, 5000, 5000)
        Channel.BeginReceive(Buffer, 0, BUFFER_SIZE, SocketFlags.None, AddressOf OnChannelRead, Me)
    End Sub

    ''' <summary>
    ''' Every step sits in one Try, so the first step that fails skips the rest, and the Finally
    ''' still clears _IsConnected and raises both events. Stop can be reached from the quit command,
    ''' a zero-byte read and the poll timer. When more than one of these fires, the events are
    ''' raised each time.
    ''' </summary>
    Public Sub [Stop]()
        Try
            CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).UnRegister(Me)
            ' Later timer callbacks are stopped before the socket itself is closed.
            tmrPollSocket.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            Channel.Shutdown(SocketShutdown.Both)
            Channel.Close()
        Catch ex As Exception
        Finally
            _IsConnected = False
            RaiseEvent OnSocketClosed(Me)
            RaiseEvent OnDisconnected(Me)
        End Try
    End Sub


    ''' <summary>
    ''' Completion callback of the receive loop. It turns the received bytes into text, splits
    ''' complete commands on CR and runs each one through UIProcess in order, then starts the next
    ''' receive. A zero-byte read means the client closed the connection, and it ends the session.
    ''' </summary>
    Public Sub OnChannelRead(ar As IAsyncResult)
        Dim bytes As Integer
        Try
            bytes = Channel.EndReceive(ar)
        Catch ex As Exception                                           'Closed by quit or the poll timer while this receive was pending
            Return
        End Try
        If bytes > 0 Then
            Try
                ' Decodes the whole buffer rather than only the count received. The zeros left by
                ' the initial fill or by Array.Clear become Chr(0), which the next line strips, so
                ' only the received text remains.
                Dim s As String = Text.Encoding.Default.GetString(Buffer)
                s = s.Replace(Chr(0), "")
                ' Dropping LF makes a CRLF-terminated line end at its CR. A line ended by LF alone
                ' stays pending until a CR arrives.
                s = s.Replace(Chr(10), "")
                UICommand &= s
                ' Example: a read of "1" CR LF "2" leaves "1" CR "2" after cleaning. "1" is
                ' processed, and "2" waits in UICommand until a later read brings its CR.
                While UICommand.IndexOf(Chr(13)) >= 0                           'Command Ended
                    Dim Command = UICommand.Substring(0, UICommand.IndexOf(Chr(13)))
                    UICommand = UICommand.Substring(UICommand.IndexOf(Chr(13)) + 1)
                    UIProcess(Command)
                End While
            Catch ex As Exception
                Log.Error("Bad Data Received. Decoding aborted")
            End Try
            If _IsConnected Then                                        'Not after quit, which has closed the socket
                ' The next read is decoded in full, so old bytes must be zeroed. Example: after
                ' "12345" CR, a read of "6" CR would otherwise decode as "6" CR "345" CR and run
                ' "345" as a second command.
                Array.Clear(Buffer, 0, BUFFER_SIZE)
                Channel.BeginReceive(Buffer, 0, BUFFER_SIZE, SocketFlags.None, AddressOf OnChannelRead, Me)
            End If
        Else
            '0 Bytes Received. Close Socket
            [Stop]()
        End If
    End Sub

    ''' <summary>
    ''' Wraps the bytes in the frame built by ProtocolDorrerixExtended.Encode before sending. The
    ''' text helpers below send raw text instead.
    ''' </summary>
    Private Sub Send(data As List(Of Byte))
        Dim p As New ProtocolDorrerixExtended
        data = p.Encode(data)
        Dim txData As Byte() = data.ToArray
        Channel.BeginSend(txData, 0, txData.Length, SocketFlags.None, AddressOf OnChannelSent, Me)
    End Sub

    ''' <summary>
    ''' All three text helpers start with one space. Send leaves the cursor on the same line for
    ''' prompts, SendLine ends with CRLF, and SendNewLine also begins with CRLF so its text starts
    ''' on a fresh line.
    ''' </summary>
    Private Sub Send(Data As String)
        Dim Buffer() As Byte = Text.Encoding.Default.GetBytes(" " & Data)
        Channel.BeginSend(Buffer, 0, Buffer.Length, SocketFlags.None, AddressOf OnChannelSent, Me)
    End Sub

    Private Sub SendLine(Data As String)
        Dim Buffer() As Byte = Text.Encoding.Default.GetBytes(" " & Data & vbCrLf)
        Channel.BeginSend(Buffer, 0, Buffer.Length, SocketFlags.None, AddressOf OnChannelSent, Me)
    End Sub

    Private Sub SendNewLine(Data As String)
        Dim Buffer() As Byte = Text.Encoding.Default.GetBytes(vbCrLf & " " & Data & vbCrLf)
        Channel.BeginSend(Buffer, 0, Buffer.Length, SocketFlags.None, AddressOf OnChannelSent, Me)
    End Sub

    ''' <summary>
    ''' Only completes the send. The number of bytes actually written is not checked.
    ''' </summary>
    Private Sub OnChannelSent(ar As IAsyncResult)
        Try
            Channel.EndSend(ar)
        Catch ex As Exception                                           'Closed while this send was pending
        End Try
    End Sub


    ''' <summary>
    ''' Poll with SelectRead returns True when data is waiting or the connection has been closed.
    ''' With no bytes available, only the closed case remains, so the session is stopped. Any
    ''' exception, for example from a disposed socket, is treated as a disconnect as well.
    ''' </summary>
    Public Sub PollSocket(Sck As Socket)
        Try
            If Sck.Poll(1, SelectMode.SelectRead) And Sck.Available = 0 Then
                'Remote Host Closed on Other Side
                Log.Info("Client Disconnected")
                [Stop]()
            End If
        Catch ex As Exception
            Log.Info("Client Disconnected")
            [Stop]()
        End Try
    End Sub

    ''' <summary>
    ''' Paints the screen for the current UIState. It only writes to the socket and never changes
    ''' any state.
    ''' </summary>
    Public Sub UIShow()
        Select Case UIState
            Case UI_STATES.WELCOME
                SendNewLine("**************************************")
                SendLine("**************************************")
                SendLine("* Welcome to ELECTRON MANAGER Telnet *")
                ' The version shown is that of the entry assembly, which is the running program.
                SendLine($"* Version {System.Reflection.Assembly.GetEntryAssembly().GetName().Version}                   *")
                SendLine("**************************************")
                SendLine("**************************************")
                SendLine("1.- List Charge Points")
                SendLine("2.- SUI")
                SendLine("3.- STM Commands")
                SendLine("4.- Update STM Firmware")
                SendLine("5.- Update 217 CP Firmware (Bare Metal)")
                SendLine("6.- Update 317 CP Firmware (Bare Metal)")
                SendLine("7.- Update 418A CP Firmware (Bare Metal)")
                SendLine("8.- Update 418B CP Firmware (Bare Metal)")
                SendLine("9.- Update 318 CP Firmware (Linux)")
                SendLine("A.- Update Firmware Test")
                SendLine("Q.- Quit")
                SendLine("")
                Send("Your Choice:")
            Case UI_STATES.STM_COMMANDS
                SendNewLine("*------------------------------------*")
                SendLine("* STM COMMANDS                       *")
                SendLine("*------------------------------------*")
                SendLine("1.- STOP STM")
                SendLine("2.- START STM")
                SendLine("3.- RESET STM")
                SendLine("4.- Quit")
                Send("Select Command:")
            Case UI_STATES.SUI
                ' Both SUI states use the selected point's Setup.Address as the prompt. SUI_PROMPT
                ' ends the current line first, so the prompt starts fresh after a command or an
                ' empty line.
                Send($"CP-{SelectedSUIChargePoint.Setup.Address}>>")
            Case UI_STATES.SUI_PROMPT
                SendLine("")
                Send($"CP-{SelectedSUIChargePoint.Setup.Address}>>")
            Case UI_STATES.UPDATE_FIRM
                SendNewLine("*------------------------------------*")
                SendLine("* UPDATE FIRMWARE                    *")
                SendLine("* (ESC ENTER to quit)                *")
                SendLine("*------------------------------------*")
                ' The text of option 1 depends on the model set by menu choices 5 to 8. A model
                ' outside these four cases shows only the Quit option.
                Select Case BMUpdater.Model
                    Case BaremetalUpdater.UPD_MODELS.DORRERIX217
                        SendLine("1.- Process dorrerix217.pfl             ")
                    Case BaremetalUpdater.UPD_MODELS.DORRERIX317
                        SendLine("1.- Process dorrerix317.pfl             ")
                    Case BaremetalUpdater.UPD_MODELS.DORRERIX418A
                        SendLine("1.- Process dorrerix418a.pfl             ")
                    Case BaremetalUpdater.UPD_MODELS.DORRERIX418B
                        SendLine("1.- Process dorrerix418b.pfl             ")
                End Select
                SendLine("2.- Quit                             ")
                Send("Your Choice:")
            Case UI_STATES.UPDATE_FIRM_LINUX
                SendNewLine("*------------------------------------*")
                SendLine("* FILE UPDATER (LINUX)               *")
                SendLine("* (ESC ENTER to quit)                *")
                SendLine("*------------------------------------*")
                SendLine("1.- Process dorrerix318.pfl             ")
                SendLine("2.- Quit                             ")
                Send("Your Choice:")
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Starts the Y/N walk at the first entry of PointsToUpdate and switches to SELECT_POINTS.
    ''' Index 0 is read without a guard, so the list must not be empty; both profile branches call
    ''' this only when Count is above zero.
    ''' </summary>
    Public Sub UIPrepareAnyPointsToUpdate()
        IndexPointToUpdate = 0
        Dim Cp As ChargePoint = PointsToUpdate(IndexPointToUpdate)
        SendNewLine("")
        Send($"UPDATE {Cp.Setup.Id} - {Cp.Setup.BoxId} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel} ?[N]")
        UIState = UI_STATES.SELECT_POINTS
    End Sub

    ''' <summary>
    ''' Runs one entered command, without its CR or LF, against the current UIState. Many branches
    ''' change UIState and some repaint with UIShow. Branches that only set the state leave the
    ''' screen unchanged until the next command or card answer arrives.
    ''' </summary>
    Public Sub UIProcess(Command As String)

        Select Case UIState
            Case UI_STATES.WELCOME
                Select Case Command

                    Case "1"                                            'List Charge Points
                        SendNewLine($"** INSTALLATION {MyInstall.Setup.Name} **")
                        For Each Cp As ChargePoint In MyInstall.CPManager.ChargePoints.Values
                            ' Each point is listed with the name of its first connector. A point
                            ' without connectors throws here, and OnChannelRead logs the error.
                            SendLine($"{Cp.Setup.Id} - {Cp.Setup.BoxId} - {Cp.Connectors(0).Setup.Name} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel} - Ver.{Cp.Setup.FirmwareVersion}")
                        Next

                    Case "2"
                        SendNewLine("*------------------------------------*")
                        SendLine("* SERIAL USER INTERFACE              *")
                        SendLine("* ('quit' closes session)            *")
                        SendLine("*------------------------------------*")
                        SendLine("")
                        Send("Select Charge Point:")
                        ' UIShow has no case for SELECT_CP, so the repaint after this Select adds
                        ' nothing. The Id the user types next is handled in the SELECT_CP branch.
                        UIState = UI_STATES.SELECT_CP

                    Case "3"
                        UIState = UI_STATES.STM_COMMANDS

                    Case "4"
                        SendNewLine("Request Firmware Update to STM...")
                        Dim Command2Send As New CardSTMCommand With {
                            .Owner = Card.GALRORO_OWNER,
                            .TicketId = TicketManager.GetTicket,
                            .Action = CardSTMCommand.ACTIONS.UPLOAD_STM_FIRM,
                            .Payload = New List(Of Byte)
                            }
                        SendCard(Command2Send)
                        ' UIShow prints nothing for WAIT_ANSWER_STM. The STM answer card, handled
                        ' in ProcessCard, writes the result and sets the next state.
                        UIState = UI_STATES.WAIT_ANSWER_STM

                        Log.Trace("Request Firmware Update to STM")

                    Case "5"
                        ' Choices 5 to 8 differ only in Model. Each one resets BMUpdater to INIT,
                        ' so the confirmed update always begins at the first step, and then shows
                        ' the update menu for that model.
                        UpdateType = UPDATER_TYPES.BARE_METAL
                        BMUpdater.Model = BaremetalUpdater.UPD_MODELS.DORRERIX217
                        BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.INIT
                        AnyPoints = True
                        UIState = UI_STATES.UPDATE_FIRM
                    Case "6"
                        UpdateType = UPDATER_TYPES.BARE_METAL
                        BMUpdater.Model = BaremetalUpdater.UPD_MODELS.DORRERIX317
                        BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.INIT
                        AnyPoints = True
                        UIState = UI_STATES.UPDATE_FIRM
                    Case "7"
                        UpdateType = UPDATER_TYPES.BARE_METAL
                        BMUpdater.Model = BaremetalUpdater.UPD_MODELS.DORRERIX418A
                        BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.INIT
                        AnyPoints = True
                        UIState = UI_STATES.UPDATE_FIRM
                    Case "8"
                        UpdateType = UPDATER_TYPES.BARE_METAL
                        BMUpdater.Model = BaremetalUpdater.UPD_MODELS.DORRERIX418B
                        BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.INIT
                        AnyPoints = True
                        UIState = UI_STATES.UPDATE_FIRM
                    Case "9"
                        UpdateType = UPDATER_TYPES.LINUX

                        ' The Linux updater restarts at PUBLISH_FINFO, the first step handled in
                        ' UpdateFirmwareLinux.
                        LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.PUBLISH_FINFO

                        AnyPoints = True
                        UIState = UI_STATES.UPDATE_FIRM_LINUX
                    Case "A", "a"
                        Installation.UpdStart = DateTime.Now.AddMinutes(2)
                        SendNewLine($"Try to Upload Firmware at {Installation.UpdStart}")

                    Case "Q", "q"
                        ' After quit, _IsConnected is False, so OnChannelRead does not start
                        ' another receive.
                        [Stop]()
                    Case Else
                        SendNewLine("<Unknown Command>")
                        Command = ""

                End Select
                ' Repaints for whatever state the choice has set. The main menu shows again after
                ' 1, A and unknown input, the STM or update menu after 3 and 5 to 9, and nothing
                ' after 2 and 4.
                UIShow()

            Case UI_STATES.SELECT_CP
                Dim Id As Integer?
                ' An empty or non-numeric line leaves Id as Nothing. Only the error is written,
                ' and the state stays SELECT_CP.
                If IsNumeric(Command) Then Id = Integer.Parse(Command)
                If Id Is Nothing Then
                    SendLine($"<ERROR: Invalid Number>")
                Else
                    ' Matches on c.Id, while the other lookups in this class use Setup.Id.
                    ' SingleOrDefault gives Nothing when no point matches, which returns to the
                    ' main menu, and it throws when more than one point matches.
                    SelectedSUIChargePoint = (From c In MyInstall.CPManager.ChargePoints.Values Where c.Id = Id).SingleOrDefault
                    If SelectedSUIChargePoint Is Nothing Then
                        SendLine($"Charge Point with Id={Id} NOT FOUND")
                        UIState = UI_STATES.WELCOME
                    Else
                        SendNewLine("")
                        UIState = UI_STATES.SUI
                    End If
                End If
                UIShow()

            Case UI_STATES.STM_COMMANDS
                ' Choices 1 to 3 each send one STM command card and then wait for its answer.
                ' Input other than 1 to 4 is ignored without a message, and the state stays as it
                ' is.
                Select Case Command
                    Case "1"
                        SendNewLine("Sending Stop STM Monitor...")
                        Dim Command2Send As New CardSTMCommand With {
                            .Owner = Card.GALRORO_OWNER,
                            .TicketId = TicketManager.GetTicket,
                            .Action = CardSTMCommand.ACTIONS.STOP_MONITOR,
                            .Payload = New List(Of Byte)
                            }
                        SendCard(Command2Send)
                        UIState = UI_STATES.WAIT_ANSWER_STM

                        Log.Trace("Telnet Sends Stop STM Monitor")

                    Case "2"
                        SendNewLine("Sending Start STM Monitor...")
                        Dim Command2Send As New CardSTMCommand With {
                            .Owner = Card.GALRORO_OWNER,
                            .TicketId = TicketManager.GetTicket,
                            .Action = CardSTMCommand.ACTIONS.START_MONITOR,
                            .Payload = New List(Of Byte)
                            }
                        SendCard(Command2Send)
                        UIState = UI_STATES.WAIT_ANSWER_STM

                        Log.Trace("Telnet Sends Start STM Monitor")

                    Case "3"
                        SendNewLine("Sending Reset STM...")
                        Dim Command2Send As New CardSTMCommand With {
                            .Owner = Card.GALRORO_OWNER,
                            .TicketId = TicketManager.GetTicket,
                            .Action = CardSTMCommand.ACTIONS.RESET,
                            .Payload = New List(Of Byte)
                            }
                        SendCard(Command2Send)
                        UIState = UI_STATES.WAIT_ANSWER_STM

                        Log.Trace("Telnet Sends Reset STM")

                    Case "4"
                        UIState = UI_STATES.WELCOME
                        UIShow()
                End Select

            Case UI_STATES.SUI, UI_STATES.SUI_PROMPT
                ' The comparison ignores case, so QUIT, Quit and quit all leave the SUI. An empty
                ' line only redraws the prompt on a new line.
                If Command.ToUpper = "QUIT" Then
                    UIState = UI_STATES.WELCOME
                ElseIf Command = "" Then
                    UIState = UI_STATES.SUI_PROMPT
                Else
                    SendNewLine($"Process Command {Command}")
                    SendLine("")
                    Dim Command2Send As New CardSUICommand With {
                        .Owner = Card.GALRORO_OWNER,
                        .CPId = SelectedSUIChargePoint.Setup.Id,
                        .TicketId = TicketManager.GetTicket,
                        .Payload = Text.Encoding.Default.GetBytes(Chr(SUI_CMD) & Command).ToList
                        }
                    SendCard(Command2Send)
                    Log.Trace($"Telnet Sends SUI Command <{Command}> to {SelectedSUIChargePoint.Setup.BoxId}")
                    ' The prompt returns at once, without waiting for the answer, so the answer
                    ' text can appear after the prompt.
                    UIState = UI_STATES.SUI_PROMPT
                End If
                UIShow()

            Case UI_STATES.UPDATE_FIRM
                Select Case Command
                    Case "1"                                            'Select Profile
                        ' Here UIState stays UPDATE_FIRM and nothing is repainted, so the next
                        ' line is read again as an update-menu choice.
                        If Not File.Exists(BMUpdater.Profile) Then
                            SendNewLine($"<ERROR: File {BMUpdater.Profile} does not exist. Upgrade not possible.>")
                            Exit Sub
                        End If


                        ' Drops the first five characters of the model's enum name, so DORRERIX317
                        ' gives "RIX317". Only points whose FirmwareVersion contains that text are
                        ' offered, and points with no version are skipped.
                        Dim Version As String = BMUpdater.Model.ToString.Substring(5)   'GET DORRERIX317 From MODEL

                        PointsToUpdate.Clear()
                        PointsToUpdate.AddRange(From c In MyInstall.CPManager.ChargePoints.Values Where c.Setup.FirmwareVersion IsNot Nothing AndAlso c.Setup.FirmwareVersion.Contains(Version))

                        SendNewLine($"Loading Profile {BMUpdater.Profile}...")
                        ' The profile must be loaded before FileName and FileVersion are read
                        ' below.
                        BMUpdater.LoadProfile()
                        SendNewLine("<< PROFILE INFORMATION>>")
                        SendNewLine($"File: {BMUpdater.FileName}")
                        SendLine($"Version: {BMUpdater.FileVersion}")
                        If Not File.Exists(BMUpdater.FileName) Then
                            SendNewLine($"<ERROR: File {BMUpdater.FileName} does not exist. Upgrade not possible.>")
                            ' Returns to the main menu without a repaint, so the next line typed
                            ' is read as a main-menu choice.
                            UIState = UI_STATES.WELCOME
                            Exit Sub
                        End If

                        SendNewLine("<< AVAILABLE FIRMWARE DEVICES TO UPDATE>>")
                        For Each Cp As ChargePoint In PointsToUpdate
                            SendLine($"{Cp.Setup.Id} - {Cp.Setup.BoxId} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel}")
                        Next

                        If PointsToUpdate.Count = 0 Then
                            SendNewLine($"There are not CP to continue updating. Press any key to continue.")
                            UIState = UI_STATES.WELCOME
                            Exit Sub
                        Else
                            UIPrepareAnyPointsToUpdate()
                        End If

                    Case "2"                                            'Exit
                        UIState = UI_STATES.WELCOME
                        UIShow()

                    Case Else
                        SendNewLine("<ERROR: Bad command>")
                End Select

            Case UI_STATES.SELECT_POINTS
                ' Any answer other than Y or y, including an empty line, counts as no. This
                ' matches the [N] default shown in the prompt.
                If Command.ToUpper <> "Y" Then                          'Select points to Update
                    PointsToRemove.Add(PointsToUpdate(IndexPointToUpdate))
                End If
                IndexPointToUpdate += 1
                ' Example: with three points answered Y, N, Y, the question is asked three times.
                ' After the third answer the second point is removed, and two points remain for
                ' confirmation.
                If IndexPointToUpdate < PointsToUpdate.Count Then       'Ask for next Charge Point
                    Dim Cp As ChargePoint = PointsToUpdate(IndexPointToUpdate)
                    SendLine("")
                    Send($"UPDATE {Cp.Setup.Id} - {Cp.Setup.BoxId} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel} ?[N]")
                Else
                    'Remove Unselected Points
                    For Each cp In PointsToRemove
                        PointsToUpdate.Remove(cp)
                    Next
                    PointsToRemove.Clear()
                    If PointsToUpdate.Count > 0 Then
                        SendNewLine("<< UPDATE FIRMWARE DEVICES LIST>>")
                        For Each Cp As ChargePoint In PointsToUpdate
                            SendLine($"{Cp.Setup.Id} - {Cp.Setup.BoxId} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel}")
                        Next
                        SendLine("")
                        Send($"Do you want to Proceed ?")
                        UIState = UI_STATES.CONFIRM_SELECTED_POINTS
                    Else
                        SendLine("")
                        Send($"No points selected. Press any key to continue...")
                        ' Nothing is repainted here. The next line typed is read as a main-menu
                        ' choice; unknown text prints <Unknown Command> and then repaints the
                        ' menu.
                        UIState = UI_STATES.WELCOME
                    End If
                End If


            Case UI_STATES.CONFIRM_SELECTED_POINTS
                ' Y starts the chosen updater at the state set by the menu choice, INIT or
                ' PUBLISH_FINFO. From then on each update answer card drives the next step. IDLE
                ' ignores every typed line until an updater sets WELCOME again.
                If Command.ToUpper = "Y" Then
                    If UpdateType = UPDATER_TYPES.BARE_METAL Then
                        UpdateFirmwareBM()
                    Else
                        UpdateFirmwareLinux()
                    End If
                    UIState = UI_STATES.IDLE
                Else
                    UIState = UI_STATES.WELCOME
                End If

            Case UI_STATES.UPDATE_FIRM_LINUX
                Select Case Command
                    Case "1"                                            'Select Profile
                        ' The Linux profile path is fixed under Settings.FirmwarePath. The
                        ' bare-metal branch takes its path from BMUpdater.Profile instead.
                        LinuxUpdater.Profile = Path.Combine(Settings.FirmwarePath, "dorrerix318.pfl")
                        If Not File.Exists(LinuxUpdater.Profile) Then
                            SendNewLine($"<ERROR: File {LinuxUpdater.Profile} does not exist. Upgrade not possible.>")
                            Exit Sub
                        End If


                        ' Applies the same five-character cut as the bare-metal branch, here to
                        ' the name of LinuxUpdater.Model.
                        Dim Version As String = LinuxUpdater.Model.ToString.Substring(5)   'GET DORRERIX317 From MODEL

                        PointsToUpdate.Clear()
                        PointsToUpdate.AddRange(From c In MyInstall.CPManager.ChargePoints.Values Where
                                                c.Setup.FirmwareVersion IsNot Nothing AndAlso c.Setup.FirmwareVersion.Contains(Version))


                        LinuxUpdater.LoadProfile()
                        SendNewLine("<< PROFILE INFORMATION>>")
                        SendNewLine($"File: {LinuxUpdater.FullFileName}")
                        SendLine($"Version: {LinuxUpdater.FileVersion}")
                        SendLine($"Compression: {LinuxUpdater.Compression}")
                        If Not File.Exists(LinuxUpdater.FullFileName) Then
                            SendNewLine($"<ERROR: File {LinuxUpdater.FullFileName} does not exist. Upgrade not possible.>")
                            UIState = UI_STATES.WELCOME
                            Exit Sub
                        End If

                        SendNewLine("<< AVAILABLE FIRMWARE DEVICES TO UPDATE>>")
                        For Each Cp As ChargePoint In PointsToUpdate
                            SendLine($"{Cp.Setup.Id} - {Cp.Setup.BoxId} - @{Cp.Setup.Address} - {Cp.Setup.VendorModel}")
                        Next

                        If PointsToUpdate.Count = 0 Then
                            SendNewLine($"There are not CP to update. Press any key to continue.")
                            UIState = UI_STATES.WELCOME
                            Exit Sub
                        Else
                            UIPrepareAnyPointsToUpdate()
                        End If

                    Case "2"                                            'Exit
                        UIState = UI_STATES.WELCOME
                        UIShow()

                    Case Else
                        SendNewLine("<ERROR: Bad command>")
                End Select

            ' Any line typed while waiting returns to the main menu without a repaint. A later STM
            ' answer still writes its result and changes the state.
            Case UI_STATES.WAIT_ANSWER_STM
                UIState = UI_STATES.WELCOME

            Case Else
        End Select
    End Sub


    Public Function GenerateProfileCard() As CardProfile Implements ICardSubscriptor.GenerateProfileCard
        Throw New NotImplementedException
    End Function


    ''' <summary>
    ''' Dispatch for cards routed to this subscriber, always returning a completed True. SUI answers
    ''' are echoed, update answers advance the updater chosen by UpdateType, and STM answers report
    ''' their result and set the next console state.
    ''' </summary>
    Public Function ProcessCard(Card As Card) As Task(Of Boolean) Implements ICardSubscriptor.ProcessCard
        Select Case Card.Type
            Case Card.CARD_TYPES.SUI_ANSWER
                Send(DirectCast(Card, CardSUIAnswer).PayloadText)

            Case Card.CARD_TYPES.UPD_ANSWER
                If UpdateType = UPDATER_TYPES.BARE_METAL Then
                    ' Each update answer, including one flagged IsTimeout, advances the updater by
                    ' exactly one step. Several steps compare Card.CPId with the point currently
                    ' being polled.
                    UpdateFirmwareBM(DirectCast(Card, CardUPDAnswer))
                Else
                    UpdateFirmwareLinux(DirectCast(Card, CardUPDAnswer))
                End If

            Case Card.CARD_TYPES.STM_ANSWER
                Dim AnswerCard As CardSTMAnswer = DirectCast(Card, CardSTMAnswer)
                Select Case AnswerCard.Action
                    Case CardSTMAnswer.ACTIONS.RESET
                        SendNewLine("Reset Accepted by STM. Press enter key to continue...")
                        UIState = UI_STATES.STM_COMMANDS
                        UIShow()

                    Case CardSTMAnswer.ACTIONS.START_MONITOR
                        SendNewLine("Start Monitor Accepted by STM. Press enter key to continue...")
                        UIState = UI_STATES.STM_COMMANDS
                        UIShow()

                    Case CardSTMAnswer.ACTIONS.STOP_MONITOR
                        SendNewLine("Stop Monitor Accepted by STM. Press enter key to continue...")
                        UIState = UI_STATES.STM_COMMANDS
                        UIShow()

                    Case CardSTMAnswer.ACTIONS.UPLOAD_STM_FIRM
                        SendNewLine("Request Update Fimware Accepted by STM. Starting Process...")
                        Task.Run(Sub()                                  'Off the card channel's thread, which acknowledges the answer and is then closed
                                     Threading.Thread.Sleep(4000)
                                     UpdateSTMFirmware()
                                 End Sub)
                        ' The menu state is set right away, before the 4-second pause and the
                        ' start of the upload. Upload messages then appear on the same telnet
                        ' socket.
                        UIState = UI_STATES.WELCOME

                    Case CardSTMAnswer.ACTIONS.TEST_UARTS
                        SendNewLine("STM UARTS Test Result")
                        SendNewLine("---------------------")
                        ' Payload bytes 0 to 4 each map to one port result. A payload shorter than
                        ' five bytes throws here.
                        SendNewLine($"RS485-0: {CType(AnswerCard.Payload(0), CardSTMAnswer.TEST_RESULT)}")
                        SendNewLine($"RS485-1: {CType(AnswerCard.Payload(1), CardSTMAnswer.TEST_RESULT)}")
                        SendNewLine($"RS485-2: {CType(AnswerCard.Payload(2), CardSTMAnswer.TEST_RESULT)}")
                        SendNewLine($"RS485-3: {CType(AnswerCard.Payload(3), CardSTMAnswer.TEST_RESULT)}")
                        SendNewLine($"RS485-4: {CType(AnswerCard.Payload(4), CardSTMAnswer.TEST_RESULT)}")
                        SendNewLine("Press enter key to continue...")
                        UIState = UI_STATES.STM_COMMANDS
                        UIShow()

                End Select

        End Select

        Return Task.FromResult(True)

    End Function
    Public Function SendCard(Card As Card) As Boolean Implements ICardSubscriptor.SendCard
        ' Sends through the manager of the serial server channel. Callers in this class ignore the
        ' Boolean it returns.
        Return CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).SendCard(Card)
    End Function

    ''' <summary>
    ''' Inside this method, the Channel parameter hides the socket field of the same name and holds
    ''' the card's channel byte. Calls pass 0 for Linux broadcasts, 2 for bare-metal data blocks and
    ''' the point's Setup.Channel for polls.
    ''' </summary>
    Public Sub SendUdpCard(CPId As Byte, Channel As Byte, Payload As List(Of Byte))
        Dim UpdCard As New CardUPDCommand() With {
            .Owner = Card.GALRORO_OWNER,
            .CPId = CPId,
            .Channel = Channel,
            .TicketId = TicketManager.GetTicket,
            .Payload = Payload
            }
        SendCard(UpdCard)
    End Sub

    ''' <summary>
    ''' Starts a poll round at the first point. That point's answer triggers the next call of the
    ''' active updater, which calls SendCommandNextPoint, so the round walks the list one answer at
    ''' a time. Returns False and sends nothing when the list is empty.
    ''' </summary>
    Public Function SendCommandFirstPoint(Payload As List(Of Byte)) As Boolean
        CurrentCP = 0
        If PointsToUpdate.Count > 0 Then
            SendUdpCard(PointsToUpdate(CurrentCP).Setup.Id, PointsToUpdate(CurrentCP).Setup.Channel, Payload)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Example: with three points, the first call moves CurrentCP to 1 and the second call to 2,
    ''' and both send. The third call moves it to 3 and returns False, which the updaters treat as
    ''' the end of the round.
    ''' </summary>
    Public Function SendCommandNextPoint(Payload As List(Of Byte)) As Boolean
        CurrentCP += 1
        If CurrentCP < PointsToUpdate.Count Then
            SendUdpCard(PointsToUpdate(CurrentCP).Setup.Id, PointsToUpdate(CurrentCP).Setup.Channel, Payload)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies the removals marked during a poll round, writes each one to the console and empties
    ''' PointsToRemove. It always returns True.
    ''' </summary>
    Public Function RemovePointsOnError() As Boolean


        For Each Cp As ChargePoint In PointsToRemove
            PointsToUpdate.Remove(Cp)
            SendLine($"Charge Point {Cp.Setup.BoxId} / {Cp.Setup.Address} reports error or timed out. Will be ignored on update process.")
        Next
        PointsToRemove.Clear()
        Return True

    End Function

    ''' <summary>
    ''' Linux updater, one step per call. The first call comes from the confirmation and has no
    ''' card. Later calls come from ProcessCard with an update answer, which the *_NEXT states need
    ''' because they read Card. The cycle broadcasts the file info, polls each point to confirm it,
    ''' then repeats broadcast-block and poll-confirm until the file is sent, and finally broadcasts
    ''' the update command.
    ''' </summary>
    Public Sub UpdateFirmwareLinux(Optional Card As CardUPDAnswer = Nothing)
        Select Case LinuxUpdater.UpdState
            Case LinuxUpdater.UPD_STATE.PUBLISH_FINFO                                 'Init the Process and Send the Signal to Ask the CP is Available and the Version it has to receive Firmware
                If PointsToUpdate.Count > 0 Then
                    SendLine($"Starting UPDATING Profile at [{DateTime.Now.ToLocalTime}]")
                    SendLine("Sending File Info Broadcasting...")
                    CurrentCP = 0
                    Dim Payload As List(Of Byte) = LinuxUpdater.GetFileInfo
                    ' Nothing from GetFileInfo means no file-info packet could be built from the
                    ' profile. The update then stops before anything is broadcast.
                    If Payload Is Nothing Then
                        SendNewLine("Profile format is not valid. Process Aborted.")
                        UIState = UI_STATES.WELCOME
                    Else
                        SendUdpCard(BROADCAST_ADDRESS, 0, Payload)
                        ' The next update answer, whatever it contains, starts the confirmation
                        ' round in CONFIRM_FINFO.
                        LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.CONFIRM_FINFO
                    End If

                Else
                    SendNewLine("There are not available charge points to update. Process Aborted.")
                    UIState = UI_STATES.WELCOME
                End If
            Case LinuxUpdater.UPD_STATE.CONFIRM_FINFO                                 'Receive The Answer. Mark to remove those that doesn't answer
                SendCommandFirstPoint(LinuxUpdater.GetRequestConfirmation(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_INFO))
                LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.CONFIRM_FINFO_NEXT
            Case LinuxUpdater.UPD_STATE.CONFIRM_FINFO_NEXT                           'Send the REQ INFO to Every Point Selected
                ' An answer from any point other than the one being polled leaves CurrentCP and
                ' the state unchanged, so the round keeps waiting for the expected point.
                If Card.CPId <> PointsToUpdate(CurrentCP).Setup.Id Then Exit Sub    'Ignore not expected response
                ' The marked point stays in the list until the round ends, so the positions that
                ' CurrentCP refers to do not shift.
                If Card.IsTimeout OrElse Not LinuxUpdater.ValidateConfirmRequest(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_INFO, Card.Payload) Then
                    PointsToRemove.Add(PointsToUpdate(CurrentCP))
                End If
                If Not SendCommandNextPoint(LinuxUpdater.GetRequestConfirmation(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_INFO)) Then
                    RemovePointsOnError()
                    If PointsToUpdate.Count > 0 Then
                        SendLine("Sending File Data Broadcasting...")
                        ' Once the list is pruned, the first data block is broadcast. The next
                        ' answer starts the confirmation round for that block.
                        SendUdpCard(BROADCAST_ADDRESS, 0, LinuxUpdater.GetDataBlock)
                        SendLine($"Package {LinuxUpdater.Progress} of {LinuxUpdater.Pages} Sent.")
                        LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.CONFIRM_PACKET
                    Else
                        SendNewLine("There are not available charge points to update. Process Aborted. ")
                        UIState = UI_STATES.WELCOME
                    End If

                End If
            Case LinuxUpdater.UPD_STATE.CONFIRM_PACKET
                SendCommandFirstPoint(LinuxUpdater.GetRequestConfirmation(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_DATA))
                LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.CONFIRM_PACKET_NEXT
            Case LinuxUpdater.UPD_STATE.CONFIRM_PACKET_NEXT
                If Card.CPId <> PointsToUpdate(CurrentCP).Setup.Id Then Exit Sub    'Ignore not expected response
                If Card.IsTimeout OrElse Not LinuxUpdater.ValidateConfirmRequest(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_DATA, Card.Payload) Then
                    PointsToRemove.Add(PointsToUpdate(CurrentCP))
                End If
                If Not SendCommandNextPoint(LinuxUpdater.GetRequestConfirmation(LinuxUpdater.LINUX_UPLOAD_COMANDS.FILE_DATA)) Then
                    RemovePointsOnError()
                    If PointsToUpdate.Count > 0 Then
                        ' While FirmwareSent is False, another block goes out and the cycle
                        ' returns to CONFIRM_PACKET. Once it is True, the do-update command is
                        ' broadcast and every remaining point is reported as updated.
                        If Not LinuxUpdater.FirmwareSent Then
                            SendUdpCard(BROADCAST_ADDRESS, 0, LinuxUpdater.GetDataBlock)
                            SendLine($"Package {LinuxUpdater.Progress} of {LinuxUpdater.Pages} Sent.")
                            LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.CONFIRM_PACKET
                        Else
                            SendUdpCard(BROADCAST_ADDRESS, 0, LinuxUpdater.GetDoFileUpdate)
                            LinuxUpdater.UpdState = LinuxUpdater.UPD_STATE.FINISHED
                            SendNewLine("<< SUCCESSFULL UPDATED DEVICES LIST>>")
                            For Each Cp As ChargePoint In PointsToUpdate
                                SendLine($"Charge Point {Cp.Setup.Address} Updated Successfully")
                            Next
                            SendNewLine($"<< PROCESS FINISHED at {DateTime.Now.ToLocalTime}>>")
                            UIState = UI_STATES.WELCOME
                        End If
                    Else
                        SendNewLine($"There are not available charge points to update. Process Aborted at {DateTime.Now.ToLocalTime}.")
                        UIState = UI_STATES.WELCOME
                    End If

                End If
            Case LinuxUpdater.UPD_STATE.FINISHED
        End Select
    End Sub


    ''' <summary>
    ''' Uploads the STM firmware file over the serial port that the card channel uses. It checks
    ''' that the file exists and that its signature is valid, closes the card channel to free the
    ''' port, opens the port at 115200 baud through GenIODevice and starts an upload to section 0.
    ''' The card channel is only reopened in UpdSec_OnProcessFinished, so no cards flow until then.
    ''' </summary>
    Public Sub UpdateSTMFirmware()
        Dim Firmware As String

        Globals.Log = LogManager.GetCurrentClassLogger

        SendNewLine("-------- STM32f429 Electron Manager Updater -----------")
        Firmware = Path.Combine(Settings.FirmwarePath, "galroro_f.bin")
        If Not File.Exists(Firmware) Then
            SendNewLine($"<ERROR: File not found -> {Firmware}>")
            Exit Sub
        End If

        If Signer.ValidateSignature(Signer.APP_TYPES.APPLICATION, Signer.ARQUITECTURES.STM32F4XX, Firmware) <> Signer.ERRORS.NO_ERROR Then
            SendNewLine($"<ERROR: Signature Failed on {Firmware}>")
            Exit Sub
        End If

        CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).Close           'I Close the comm Port to send new file to STM
        Dev = New GenIODevice
        Dev.SetCommAndBauds(CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).PortName, 115200)

        Dim fi As New FileInfo(Firmware)
        ' The file length goes through CInt, which throws for a file larger than Integer.MaxValue
        ' bytes.
        UpdSec = New SectionUploadProcess(Dev, Firmware, CInt(fi.Length), SECTION_TO_UPLOAD)
        If Not UpdSec.Start() Then                                      'Port not opened: the card channel is opened again
            SendNewLine($"<ERROR: Port {CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).PortName} cannot be opened>")
            ' Calling the finished handler directly closes Dev and restarts the card channel, just
            ' as a normal end would.
            UpdSec_OnProcessFinished(UpdSec)
        End If


    End Sub

    Public Sub ProcessEnd(Sender As Object)
    End Sub


    ''' <summary>
    ''' The Static oldState keeps its value between calls and between uploads in this session, so a
    ''' repeated state is written only once. IDLE updates the stored state but writes nothing.
    ''' </summary>
    Private Sub UpdSec_OnStateChange(Sender As Object, State As SectionUploadProcess.UPLOAD_SECTION_STATES) Handles UpdSec.OnStateChange
        Static oldState As SectionUploadProcess.UPLOAD_SECTION_STATES
        If State <> oldState Then
            oldState = State
            Select Case State
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.IDLE
                    Exit Sub
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.NOT_ALLOWED
                    SendLine("Section number is not available on device")
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.REQUESTING
                    SendLine("Requesting Section Access...")
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.SENDING
                    SendLine("Sending data file...")
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.TIMEOUT
                    SendLine("ERROR: Communication Timeout")
                Case SectionUploadProcess.UPLOAD_SECTION_STATES.REPLAY
                    SendLine("Retrying packet to send...")
            End Select

        End If
    End Sub

    Private Sub UpdSec_OnTimeout(Sender As Object) Handles UpdSec.OnTimeout
        SendNewLine("<ERROR: Timeout on file transmit>")
    End Sub

    ''' <summary>
    ''' Writes a line only when the percentage changes. The Static value carries over to the next
    ''' upload in the session, so a first report equal to the last report of the previous upload is
    ''' skipped.
    ''' </summary>
    Private Sub UpdSec_OnProgressChange(Sender As Object, Progress As Integer) Handles UpdSec.OnProgressChange
        Static oldProgress As Integer
        If oldProgress <> Progress Then
            oldProgress = Progress
            SendLine($"Completed: {Progress} %")
        End If
    End Sub

    ''' <summary>
    ''' Ends every STM upload, whether it succeeded or not. It closes the device, restarts the
    ''' serial server card channel and returns to the main menu without repainting it.
    ''' </summary>
    Private Sub UpdSec_OnProcessFinished(ByVal Sender As Object) Handles UpdSec.OnProcessFinished
        SendNewLine("Process Finished")
        Dev.Close()
        CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).Start
        SendNewLine("------ Process Completed. Press enter key to continue... ------")
        UIState = UI_STATES.WELCOME
    End Sub

    ''' <summary>
    ''' Writes every IPv4 address of every network interface, one per line, and leaves out loopback
    ''' addresses.
    ''' </summary>
    Public Sub DisplayIpAddress()
        Dim netInterfaces As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim i As Int32
        Dim ipProperties As System.Net.NetworkInformation.IPInterfaceProperties


        For i = 0 To netInterfaces.Length - 1
            ipProperties = netInterfaces(i).GetIPProperties()
            ' IP-Address
            For Each ip In ipProperties.UnicastAddresses
                If ip.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork And Not Net.IPAddress.IsLoopback(ip.Address) Then
                    SendNewLine($"{ip.Address.ToString}")
                End If
            Next
        Next i
    End Sub

    ''' <summary>
    ''' Bare-metal updater, one step per call. The INIT call comes from the confirmation, and each
    ''' later call carries an update answer from ProcessCard. The sequence sends SET_TELECARGA to
    ''' each point, reads each point's reference, gives each point the section and file size, waits
    ''' for the flash erase, broadcasts the file block by block, checks each point's checksum and
    ''' finally resets each point. Failing points are marked and dropped at the end of each round.
    ''' </summary>
    Public Async Sub UpdateFirmwareBM(Optional Card As CardUPDAnswer = Nothing)
        Select Case BMUpdater.UpdState
            Case BaremetalUpdater.UPD_STATE.SEND_FIRMWARE                             'File Will be sent in broadcasting
                ' LoadDataBlock returns True for the last block. The block just loaded is still
                ' sent before the state changes.
                Dim EndData As Boolean = BMUpdater.LoadDataBlock
                ' Each block goes out only after an answer to the previous broadcast arrives, plus
                ' this 800 ms pause.
                Threading.Thread.Sleep(800)
                SendUdpCard(BROADCAST_ADDRESS, 2, BMUpdater.DataChunk)
                SendLine($"Package {BMUpdater.Progress} of {BMUpdater.Pages} Sent.")
                If EndData Then                                             'All blocks has been sent. Validate Checksum
                    SendLine("Data Transferred. Validating Checksum...")
                    Threading.Thread.Sleep(800)
                    BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.VALIDATE_CHECKSUM
                End If

            Case BaremetalUpdater.UPD_STATE.VALIDATE_CHECKSUM
                ' The packet is the READ_CHEKSUM command byte followed by the bytes of ChkFile in
                ' the machine's byte order. Positions 1 to 4 are later compared with bytes 2 to 5
                ' of each answer.
                BMUpdater.InfoChecksum = New List(Of Byte)
                BMUpdater.InfoChecksum.Add(BaremetalUpdater.UPD_COMMANDS.READ_CHEKSUM)
                BMUpdater.InfoChecksum.AddRange(BitConverter.GetBytes(BMUpdater.ChkFile))
                SendLine($"Send Checksum Packet to Charger: {PointsToUpdate(0).Setup.Address}")
                SendCommandFirstPoint(BMUpdater.InfoChecksum)
                BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.VALIDATE_CHECKSUM_NEXT

            Case BaremetalUpdater.UPD_STATE.VALIDATE_CHECKSUM_NEXT            'Charger Answered for Checksum
                If Card.CPId <> PointsToUpdate(CurrentCP).Setup.Id Then Exit Sub    'Ignore not expected response
                ' IsTimeout is tested first, and OrElse stops there, so the payload of a timeout
                ' card is never read.
                If Card.IsTimeout OrElse Card.Payload(2) <> BMUpdater.InfoChecksum(1) OrElse Card.Payload(3) <> BMUpdater.InfoChecksum(2) OrElse Card.Payload(4) <> BMUpdater.InfoChecksum(3) OrElse Card.Payload(5) <> BMUpdater.InfoChecksum(4) Then

                    If Card.IsTimeout Then
                        SendLine($"Charger: {PointsToUpdate(CurrentCP).Setup.Id} did not answer to Checksum Packet")
                    Else
                        ' Hex does not pad, so the bytes 0A and 01 print as "A1". Keep this in
                        ' mind when comparing the two lines.
                        SendLine($"Checksum...: {Hex(BMUpdater.InfoChecksum(1))}{Hex(BMUpdater.InfoChecksum(2))}{Hex(BMUpdater.InfoChecksum(3))}{Hex(BMUpdater.InfoChecksum(4))}")
                        SendLine($"Checksum Rx: {Hex(Card.Payload(2))}{Hex(Card.Payload(3))}{Hex(Card.Payload(4))}{Hex(Card.Payload(5))}")
                        SendLine($"Charger: {PointsToUpdate(CurrentCP).Setup.Address} reports a bad checksum file")
                    End If
                    PointsToRemove.Add(PointsToUpdate(CurrentCP))
                Else
                    SendLine($"Checksum...: {Hex(BMUpdater.InfoChecksum(1))}{Hex(BMUpdater.InfoChecksum(2))}{Hex(BMUpdater.InfoChecksum(3))}{Hex(BMUpdater.InfoChecksum(4))}")
                    SendLine($"Checksum Rx: {Hex(Card.Payload(2))}{Hex(Card.Payload(3))}{Hex(Card.Payload(4))}{Hex(Card.Payload(5))}")
                End If
                If Not SendCommandNextPoint(BMUpdater.InfoChecksum) Then  'All Points Checked
                    RemovePointsOnError()
                    ' "F" is the reset command sent to each point in turn. Its answers are handled
                    ' in RESTART_DEVICE.
                    If SendCommandFirstPoint(Text.Encoding.Default.GetBytes("F").ToList) Then  'Proceed to Reset Charge Points
                        SendLine($"Reseting Charge Point {PointsToUpdate(0).Setup.Address}")
                        BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.RESTART_DEVICE
                    Else
                        SendNewLine("There are not available charge points to update. Process Finished. ")
                        UIState = UI_STATES.WELCOME
                    End If
                Else
                    SendLine($"Send Checksum Packet to Charger: {PointsToUpdate(CurrentCP).Setup.Address}")
                End If

            Case BaremetalUpdater.UPD_STATE.RESTART_DEVICE
                ' Answers from another point are ignored here, and the round keeps waiting for the
                ' expected one.
                If Card.CPId = PointsToUpdate(CurrentCP).Setup.Id Then
                    ' An answer byte of 1 at index 2 counts as success. Any other value, or a
                    ' timeout, marks the point.
                    If Card.IsTimeout OrElse Card.Payload(2) <> 1 Then
                        PointsToRemove.Add(PointsToUpdate(CurrentCP))
                        SendLine($"Error Restarting Charge Point {PointsToUpdate(CurrentCP).Setup.Address}")
                    End If
                    If Not SendCommandNextPoint(Text.Encoding.Default.GetBytes("F").ToList) Then
                        RemovePointsOnError()
                        SendNewLine("<< SUCCESSFULL UPDATED DEVICES LIST>>")
                        For Each Cp As ChargePoint In PointsToUpdate
                            SendLine($"Charge Point {Cp.Setup.Address} Updated Successfully")
                        Next
                        SendNewLine("<< PROCESS FINISHED >>")
                        UIState = UI_STATES.WELCOME
                    Else
                        SendLine($"Reseting Charge Point {PointsToUpdate(CurrentCP).Setup.Address}")
                    End If
                End If

            Case BaremetalUpdater.UPD_STATE.INIT
                ' The payload is the single SET_TELECARGA byte passed through Chr. An empty
                ' PointsToUpdate ends the process at once.
                If SendCommandFirstPoint(Text.Encoding.Default.GetBytes(Chr(BaremetalUpdater.UPD_COMMANDS.SET_TELECARGA)).ToList) Then  'Send Command Activate UPDATER
                    SendLine("Notifying Update Process Start...")
                    BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.NOTIFY_UPDATE
                Else
                    SendNewLine("There are not available charge points to update. Process Finished.")
                    UIState = UI_STATES.WELCOME
                End If


            Case BaremetalUpdater.UPD_STATE.NOTIFY_UPDATE
                ' Unlike the checksum and reset rounds, an answer from an unexpected point aborts
                ' to the main menu. BMUpdater.UpdState stays where it is until menu choice 5 to 8
                ' resets it to INIT.
                If Card.CPId = PointsToUpdate(CurrentCP).Setup.Id Then
                    If Card.IsTimeout OrElse Card.Payload(2) <> 1 Then
                        PointsToRemove.Add(PointsToUpdate(CurrentCP))
                    End If
                    If Not SendCommandNextPoint(Text.Encoding.Default.GetBytes(Chr(BaremetalUpdater.UPD_COMMANDS.SET_TELECARGA)).ToList) Then
                        RemovePointsOnError()
                        If SendCommandFirstPoint(Text.Encoding.Default.GetBytes("#").ToList) Then  'Verify Firmware Reference 
                            SendLine("Validating Firmware Reference...")
                            BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.READ_REFERENCE
                        Else
                            SendNewLine("There are not available charge points to update. Process Finished.")
                            UIState = UI_STATES.WELCOME
                        End If
                    End If
                Else
                    SendNewLine("ERROR: Unexpected Answer received. Process finished.")
                    UIState = UI_STATES.WELCOME
                End If

            Case BaremetalUpdater.UPD_STATE.READ_REFERENCE
                If Card.CPId = PointsToUpdate(CurrentCP).Setup.Id Then
                    ' Only a timeout marks a point in this round; the content of the answer is not
                    ' checked.
                    If Card.IsTimeout Then
                        PointsToRemove.Add(PointsToUpdate(CurrentCP))
                    End If
                    If Not SendCommandNextPoint(Text.Encoding.Default.GetBytes("#").ToList) Then
                        RemovePointsOnError()
                        ' Example: a 70000-byte file (0x00011170) gives SET_SECTION, Section,
                        ' 0x70, 0x11, 0x01, 0x00 on a little-endian machine. CByte throws if
                        ' Section is above 255.
                        BMUpdater.Firmsize = CInt(New FileInfo(BMUpdater.FileName).Length)
                        BMUpdater.InfoSection = New List(Of Byte)
                        BMUpdater.InfoSection.Add(BaremetalUpdater.UPD_COMMANDS.SET_SECTION)
                        BMUpdater.InfoSection.Add(CByte(BMUpdater.Section))
                        BMUpdater.InfoSection.AddRange(BitConverter.GetBytes(BMUpdater.Firmsize))
                        If SendCommandFirstPoint(BMUpdater.InfoSection) Then
                            SendLine($"Notifying Destination Section to Charger: {PointsToUpdate(0).Setup.Address}")
                            BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.NOTIFY_SECTION
                        Else
                            SendNewLine("There are not available charge points to update. Process Finished.")
                            UIState = UI_STATES.WELCOME
                        End If
                    End If

                Else
                    SendNewLine("ERROR: Unexpected Answer received. Process finished")
                    UIState = UI_STATES.WELCOME
                End If

            Case BaremetalUpdater.UPD_STATE.NOTIFY_SECTION
                If Card.CPId = PointsToUpdate(CurrentCP).Setup.Id Then
                    If Card.IsTimeout OrElse Card.Payload(2) <> 1 Then
                        PointsToRemove.Add(PointsToUpdate(CurrentCP))
                    End If
                    If Not SendCommandNextPoint(BMUpdater.InfoSection) Then
                        RemovePointsOnError()
                        If PointsToUpdate.Count > 0 Then
                            SendLine("Awaiting To Erase Charge Points Flash Memory")
                            ' At the Await, the method returns to ProcessCard. The rest of this
                            ' step runs later as a continuation.
                            Await Task.Delay(6000)
                            SendLine("Sending File In Broadcasting...")
                            ' The file is opened and the first block loaded here. Each later block
                            ' is loaded in SEND_FIRMWARE, one per answer.
                            BMUpdater.OpenFirmware(BMUpdater.FileName)
                            BMUpdater.LoadDataBlock()
                            CurrentCP = 0
                            Threading.Thread.Sleep(800)
                            SendLine($"Package {BMUpdater.Progress} of {BMUpdater.Pages} Sent.")
                            BMUpdater.UpdState = BaremetalUpdater.UPD_STATE.SEND_FIRMWARE    'Before the page: after the Await, its answer comes in on the card thread
                            SendUdpCard(BROADCAST_ADDRESS, 2, BMUpdater.DataChunk)
                        Else
                            SendNewLine("There are not available charge points to update. Process Finished ")
                            UIState = UI_STATES.WELCOME
                        End If

                    Else
                        SendLine($"Notifying Destination Section to Charger: {PointsToUpdate(CurrentCP).Setup.Address}")
                    End If
                Else
                    SendNewLine("ERROR: Unexpected Answer received. Process finished")
                    UIState = UI_STATES.WELCOME
                End If


        End Select
    End Sub

End Class
