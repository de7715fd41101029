' Uploads a local file into a numbered section of a connected device in packets, driven by the
' device's replies. Start switches the device to the extended protocol and connects, and Run then
' sends a presentation request with the file size, start packet and name. Each reply raised
' through IncommingData advances State: the first reply gives the section's capacity and packet
' size, and later replies accept, reject or refuse each packet. One reader opened on the file is
' shared across replies and read sequentially, so packets go out in order. Timeouts, connection
' errors, refusals and completion all end in Stop.
Imports System.IO
Imports GenIOMobilLib.My.Resources

Public Class SectionUploadProcess
    Inherits GenIOProcess

    ''' <summary>
    ''' Section details from the device's first reply, plus the packet plan derived from them and
    ''' the file size.
    ''' </summary>
    Public Structure InfoSection

        Dim Id As Byte
        Dim Enabled As Boolean
        Dim Size As UInt32
        Dim PacketSize As UInt32

        ''' <summary>
        ''' Number of packets the file needs, counting a final short packet; LastPacketSize is the
        ''' remainder, 0 when the file divides evenly.
        ''' </summary>
        Dim PacketsToWrite As UInt32
        Dim LastPacketSize As UInt16

    End Structure

    Private Property [FileName] As String 'File da caricare
    Private Property [FileSize] As Integer 'Dimensione del file da caricare

    Public Property [ActiveSection] As Byte 'Sezione da aggiornare
    Public Enum UPLOAD_SECTION_STATES
        IDLE = 0
        REQUESTING
        SENDING
        TIMEOUT
        NOT_ALLOWED
        REPLAY
    End Enum

    Private _State As UPLOAD_SECTION_STATES
    ''' <summary>
    ''' Setting State notifies bindings and raises OnStateChange every time, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property [State] As UPLOAD_SECTION_STATES
        Get
            Return _State
        End Get
        Set(value As UPLOAD_SECTION_STATES)
            _State = value
            NotifyPropertyChanged("State")
            RaiseEvent OnStateChange(Me, _State)
        End Set

    End Property

    Private _Progress As Integer
    ''' <summary>
    ''' Progress counts accepted packets. Its setter derives ProgressFloat as a fraction of
    ''' PacketsToWrite and reports a whole percentage: 3 of 4 packets gives 0.75 and an event value
    ''' of 75. While PacketsToWrite is 0 the fraction keeps its previous value.
    ''' </summary>
    Public Property Progress As Integer
        Get
            Return _Progress
        End Get
        Set(ByVal value As Integer)
            _Progress = value
            If InfoSect.PacketsToWrite > 0 Then
                Me.ProgressFloat = (CSng(_Progress) / InfoSect.PacketsToWrite)
            End If
            NotifyPropertyChanged("Progress")
            RaiseEvent OnProgressChange(Me, Convert.ToInt32(Me.ProgressFloat * 100.0F))
        End Set
    End Property

    Private _ProgressFloat As Single
    Public Property ProgressFloat As Single
        Get
            Return _ProgressFloat
        End Get
        Set(ByVal value As Single)
            _ProgressFloat = value
            NotifyPropertyChanged("ProgressFloat")
        End Set
    End Property


    Private _MaxProgress As Integer
    Public Property MaxProgress As Integer
        Get
            Return _MaxProgress
        End Get
        Set(ByVal value As Integer)
            _MaxProgress = value
            NotifyPropertyChanged("MaxProgress")
        End Set
    End Property

    Public Property [FromPacket] As UInt16 'Da quale pacchetto inizare il download (futuro)
    Private _ToSend As Integer
    ''' <summary>
    ''' Total bytes to send, set to the file size; Sent grows by each packet's length as it is read.
    ''' </summary>
    Public Property [ToSend] As Integer
        Get
            Return _ToSend
        End Get
        Set(value As Integer)
            _ToSend = value
            NotifyPropertyChanged("ToSend")

        End Set
    End Property

    Private _Sent As Integer
    Public Property [Sent] As Integer
        Get
            Return _Sent
        End Get
        Set(value As Integer)
            _Sent = value
            NotifyPropertyChanged("Sent")
        End Set
    End Property

    Private _UIMessage As String
    Public Property [UIMessage] As String
        Get
            Return _UIMessage
        End Get
        Set(value As String)
            _UIMessage = value
            NotifyPropertyChanged("UIMessage")
        End Set
    End Property


    Dim Fs As FileStream
    Dim Br As BinaryReader

    Dim ChkFile As Integer
    Dim NumBlock As Integer = 0
    Dim DataBlock(255) As Byte

    Dim InfoSect As InfoSection
    Dim PacketsWritten As UInt16


    Public Event OnStateChange(ByVal Sender As Object, ByVal State As UPLOAD_SECTION_STATES)
    Public Event OnProgressChange(ByVal Sender As Object, ByVal Progress As Integer)


    ''' <summary>
    ''' FileSize drives the packet plan and the presentation request. The file itself is opened only
    ''' after the device accepts the upload.
    ''' </summary>
    Public Sub New(Device As GenIODevice, FileName As String, FileSize As Integer, ActiveSection As Integer)
        Me.FileName = FileName
        Me.FileSize = FileSize
        Me.ActiveSection = CByte(ActiveSection)
        Me.ToSend = FileSize
        Me.oDevice = Device
        AddHandler OnTimeout, AddressOf IsTimeout

    End Sub

    ''' <summary>
    ''' Runs when a reply does not arrive in time: it closes the file, reports the timeout and
    ''' stops, with no retry here.
    ''' </summary>
    Public Overloads Overrides Sub IsTimeout(Ntries As Integer)
        CloseFile()
        Log.Error(GenIOMsg.LogSecDownTimeout)
        UIMessage = GenIOMsg.LogSecDownTimeout
        State = UPLOAD_SECTION_STATES.TIMEOUT
        [Stop]()
    End Sub


    ''' <summary>
    ''' Returns False when there is no device or when Connect fails. Otherwise it marks the process
    ''' running and sends the presentation request at once.
    ''' </summary>
    Public Overrides Function Start() As Boolean

        If Me.oDevice Is Nothing Then
            Return False
        End If

        Me.oDevice.SetProtocol(GenIODevice.PROTOCOL_TYPES.EXTENDED, 1)

        Timeout = DefaultTimeout * 3

        If Me.oDevice.Connect() Then
            Me.Status = PROCESS_STATE.RUNNING
            Me.State = UPLOAD_SECTION_STATES.REQUESTING
            Me.Run()
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Closes the reader, which also closes the stream beneath it, then marks the process stopped
    ''' and ends it.
    ''' </summary>
    Public Overrides Function [Stop]() As Boolean

        If Br IsNot Nothing Then
            Br.Close()
        End If
        Me.Status = PROCESS_STATE.STOPPED
        Me.ProcessEnd()

        Return True

    End Function


    Public Overrides Sub Run()

        Dim ToTx As GenIOCommand = Nothing

        ' State is forced to REQUESTING, so Run always sends the presentation request.
        State = UPLOAD_SECTION_STATES.REQUESTING

        If Not oDevice.IsConnected Then
            Exit Sub
        End If

        Select Case State

            Case UPLOAD_SECTION_STATES.REQUESTING

                ' The size goes out as four bytes and the start packet as two, both most
                ' significant byte first; a size of 1000 goes out as 00 00 03 E8.
                Dim aSize() As Byte = BitConverter.GetBytes(FileSize)
                Dim aStart() As Byte = BitConverter.GetBytes(FromPacket)

                Dim Payload As New List(Of Byte)

                Payload.Add(aSize(3))
                Payload.Add(aSize(2))
                Payload.Add(aSize(1))
                Payload.Add(aSize(0))

                Payload.Add(aStart(1))
                Payload.Add(aStart(0))

                ' The file name without its folder follows, encoded with the platform default
                ' encoding and ended by a zero byte.
                Payload.AddRange(System.Text.Encoding.Default.GetBytes(IO.Path.GetFileName(FileName)))
                Payload.Add(0)

                ToTx = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.PRESENTATION_WRITE, ActiveSection, Payload.ToArray)

                StartTimeout()
                Me.oDevice.Write(GenIOCommandsManager.Instance.DoPackage(ToTx))

        End Select


    End Sub


    Private Sub oDevice_ConnectionError(ByVal Sender As Object) Handles oDevice.ConnectionError
        [Stop]()
    End Sub

    Private Sub oDevice_IncommingData(Sender As Object, Data As List(Of Byte)) Handles oDevice.IncommingData

        Dim PacketLength As UInt16
        ' Static keeps the last packet command between replies, so a rejected packet can be sent
        ' again unchanged.
        Static ToTx As GenIOCommand = Nothing


        ' Any incoming data stops the pending timer; each packet sent starts a new one.
        StopTimeout()

        ' The reply is read at fixed positions, so it must hold at least nine bytes in the
        ' REQUESTING case and five otherwise.
        Select Case State
            Case UPLOAD_SECTION_STATES.REQUESTING

                With InfoSect

                    ' Size and PacketSize arrive big-endian and are reversed before BitConverter
                    ' reads them.
                    .Id = Data(1)
                    .Enabled = CBool(Data(2))
                    .Size = BitConverter.ToUInt32(Data.Skip(3).Take(4).Reverse().ToArray, 0)
                    .PacketSize = BitConverter.ToUInt16(Data.Skip(7).Take(2).Reverse().ToArray, 0)

                    ' A 1000-byte file with 256-byte packets gives 3 full packets and a remainder
                    ' of 232, so 4 packets, the last one 232 bytes long.
                    .PacketsToWrite = CUInt(FileSize \ .PacketSize)
                    .LastPacketSize = CUShort(FileSize Mod .PacketSize)

                    If .LastPacketSize > 0 Then
                        .PacketsToWrite += 1
                    End If

                End With

                MaxProgress = CInt(InfoSect.PacketsToWrite)
                Progress = 0
                Sent = 0


                PacketLength = InfoSect.PacketSize

                If InfoSect.Enabled = False Then
                    Log.Error(GenIOMsg.LogSecUpErrorWrite)
                    UIMessage = GenIOMsg.LogSecUpErrorWrite
                    State = UPLOAD_SECTION_STATES.NOT_ALLOWED
                    [Stop]()
                ElseIf InfoSect.Size < New System.IO.FileInfo(FileName).Length Then
                    Log.Error(GenIOMsg.LogSectMaxFile)
                    UIMessage = GenIOMsg.LogSectMaxFile
                    State = UPLOAD_SECTION_STATES.NOT_ALLOWED
                    [Stop]()
                Else

                    UIMessage = GenIOMsg.SecUploading
                    PacketsWritten = 0
                    OpenFile()

                    ' The first packet is short only when the whole file fits in one partial
                    ' packet.
                    If PacketsWritten = InfoSect.PacketsToWrite - 1 And (InfoSect.LastPacketSize <> 0) Then
                        PacketLength = InfoSect.LastPacketSize
                    End If

                    Sent += PacketLength

                    State = UPLOAD_SECTION_STATES.SENDING
                    ' Packet data is read straight from the shared reader, so the read position
                    ' must stay in step with PacketsWritten, which is sent as the packet index.
                    ToTx = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.TRANSFER_WRITE, ActiveSection, PacketsWritten, Br.ReadBytes(CInt(PacketLength)))
                    StartTimeout()
                    Me.oDevice.Write(GenIOCommandsManager.Instance.DoPackage(ToTx))

                End If


            Case UPLOAD_SECTION_STATES.SENDING, UPLOAD_SECTION_STATES.REPLAY

                ' Byte 4 of the reply is the verdict: 1 accepts the packet, 0 asks for it again,
                ' and any other value is a signature failure that ends the upload.
                If Data(4) = 1 Then

                    PacketsWritten += 1US
                    Progress = PacketsWritten

                    ' In the 4-packet example, the first three acceptances each send the next
                    ' packet and the fourth finishes the upload.
                    If PacketsWritten < InfoSect.PacketsToWrite Then

                        PacketLength = InfoSect.PacketSize

                        If PacketsWritten = InfoSect.PacketsToWrite - 1 And (InfoSect.LastPacketSize <> 0) Then
                            PacketLength = InfoSect.LastPacketSize
                        End If
                        Sent += PacketLength

                        State = UPLOAD_SECTION_STATES.SENDING
                        ToTx = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.TRANSFER_WRITE, ActiveSection, PacketsWritten, Br.ReadBytes(CInt(PacketLength)))
                        StartTimeout()
                        Me.oDevice.Write(GenIOCommandsManager.Instance.DoPackage(ToTx))
                    Else
                        Log.Info(GenIOMsg.LogSectUploadCompleted)
                        UIMessage = GenIOMsg.LogSecUpCompleted
                        State = UPLOAD_SECTION_STATES.IDLE
                        CloseFile()
                        [Stop]()

                    End If

                ElseIf Data(4) = 0 Then 'Errore KeySection -> Rispedisco l'ultimo pacchetto

                    ' The resend reuses the stored command, so the reader position and
                    ' PacketsWritten stay where they were.
                    State = UPLOAD_SECTION_STATES.REPLAY
                    StartTimeout()
                    Me.oDevice.Write(GenIOCommandsManager.Instance.DoPackage(ToTx))

                Else 'Errore Firma File

                    Log.Error(GenIOMsg.LogSectSignatureError)
                    UIMessage = GenIOMsg.LogSectSignatureError
                    State = UPLOAD_SECTION_STATES.IDLE
                    CloseFile()
                    [Stop]()

                End If

        End Select

    End Sub

    Private Sub OpenFile()
        ' FileMode.Open requires the file to exist; otherwise an exception is thrown here.
        Fs = New FileStream(FileName, FileMode.Open)
        Br = New BinaryReader(Fs)
    End Sub

    Private Sub CloseFile()
        If Br IsNot Nothing Then
            Br.Close()
        End If
    End Sub

End Class
