Imports NLog

''' <summary>
''' Processo per il download di una sezione dal dispositivo interessato
''' </summary>
''' <remarks></remarks>
Public Class SectionDownloadProcess
    Inherits GenIOProcess

    ''' <summary>
    ''' States of the download. There is no IDLE case in oDevice_IncommingData, so once State is
    ''' IDLE any further reply is ignored.
    ''' </summary>
    Public Enum DOWNLOAD_SECTION_STATES
        IDLE = 0
        REQUESTING
        RECEIVING
        TIMEOUT
        NOT_ALLOWED
    End Enum


    ''' <summary>
    ''' Section details taken from the reply to command &amp;H34. PacketsToRead counts the final
    ''' partial packet. LastPacketSize is the remainder, and it is 0 when Size is an exact multiple
    ''' of PacketSize.
    ''' </summary>
    Public Structure InfoSection
        Dim Id As Byte
        Dim Enabled As Boolean
        Dim Size As UInt32
        Dim PacketSize As UInt32
        Dim PacketsToRead As UInt32
        Dim LastPacketSize As UInt16
    End Structure


    ''' <summary>
    ''' Nome del file binario
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property FileName As String

    ''' <summary>
    ''' Dimensione del file in Byte
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property FileSize As Integer

    ''' <summary>
    ''' Numero di sezione attiva
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ActiveSection As Byte

    Private _State As DOWNLOAD_SECTION_STATES
    ''' <summary>
    ''' Stato del processo di download
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property State As DOWNLOAD_SECTION_STATES
        Get
            Return _State
        End Get
        Set(value As DOWNLOAD_SECTION_STATES)
            _State = value
            NotifyPropertyChanged("State")
        End Set
    End Property


    Private _Progress As Integer
    ''' <summary>
    ''' Aggiornamento pacchetti
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Progress As Integer
        Get
            Return _Progress
        End Get
        Set(value As Integer)
            _Progress = value
            ' ProgressFloat is the fraction of packets read, from 0 to 1. For example, 3 packets
            ' of 4 gives 0.75. It is skipped while PacketsToRead is 0, so it keeps its last value
            ' until the section details arrive.
            If (Me.InfoSect.PacketsToRead > 0) Then
                Dim Temp As Single = _Progress
                Me.ProgressFloat = Temp / Me.InfoSect.PacketsToRead
            End If
            NotifyPropertyChanged("Progress")
        End Set
    End Property

    '<summary>
    'Aggiornamento pacchetti in singola
    '</summary>
    '<value></value>
    '<returns></returns>
    '<remarks></remarks>
    Private _ProgressFloat As Single
    Public Property ProgressFloat As Single
        Get
            Return _ProgressFloat
        End Get
        Set(value As Single)
            _ProgressFloat = value
            NotifyPropertyChanged("ProgressFloat")
        End Set
    End Property


    Private _MaxProgress As Integer
    ''' <summary>
    ''' Valore massimo di progress
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MaxProgress As Integer
        Get
            Return _MaxProgress
        End Get
        Set(value As Integer)
            _MaxProgress = value
            NotifyPropertyChanged("MaxProgress")
        End Set
    End Property

    ''' <summary>
    ''' Numero esatto del pacchetto da cui riprendere il download
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FromPacket As UInt16

    Private _ToReceive As Integer
    ''' <summary>
    ''' Numero di byte che è necessario ricevere
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ToReceive As Integer
        Get
            Return _ToReceive
        End Get
        Set(value As Integer)
            _ToReceive = value
            NotifyPropertyChanged("ToReceive")
        End Set
    End Property

    Private _Received As Integer
    ''' <summary>
    ''' Numero di byte ricevuti
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Received As Integer
        Get
            Return _Received
        End Get
        Set(value As Integer)
            _Received = value
            NotifyPropertyChanged("Received")
        End Set
    End Property
    Private _UIMessage As String

    Public Property UIMessage As String
        Get
            Return _UIMessage
        End Get
        Set(value As String)
            _UIMessage = value
            NotifyPropertyChanged("UIMessage")
        End Set
    End Property

    Dim Fs As IO.FileStream

    Dim Bw As IO.BinaryWriter

    Dim ChkFile As Integer

    Dim NumBlock As Integer = 0

    Dim DataBlock(255) As Byte

    Dim InfoSect As InfoSection

    ''' <summary>
    ''' Zero-based index of the next packet to request, and also the number of packets written so
    ''' far. Because it is UInt16, the packet count must stay within 65535.
    ''' </summary>
    Dim PacketsRead As UInt16


    ''' <summary>
    ''' Inizializza una nuova istanza della classe
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="FileName">Percorso del file da scrivere</param>
    ''' <remarks></remarks>
    Sub New(Device As GenIODevice, FileName As String, ActiveSection As Integer)
        Me.FileName = FileName
        Me.ActiveSection = ActiveSection
        Me.oDevice = Device
        ' Timeouts from the base class arrive here. Ntries is not read.
        AddHandler OnTimeout, AddressOf IsTimeout
    End Sub

    ''' <summary>
    ''' Gestisce la scadenza del timeout
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub IsTimeout(Ntries As Integer)
        ' Closing the writer also closes its FileStream and flushes the packets already received.
        ' The partial file stays on disk. TIMEOUT is set before Stop, so listeners see the reason.
        CloseFile()
        Log.Error(My.Resources.GenIOMsg.LogSecDownTimeout)
        UIMessage = (My.Resources.GenIOMsg.LogSecDownTimeout)
        State = DOWNLOAD_SECTION_STATES.TIMEOUT
        [Stop]()
    End Sub

    ''' <summary>
    ''' Avvia il processo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Start() As Boolean
        If oDevice Is Nothing Then Return False
        oDevice.SetProtocol(GenIODevice.PROTOCOL_TYPES.EXTENDED, 1)
        ' Each request waits three times the default timeout.
        Timeout = DefaultTimeout * 3
        If oDevice.Connect() Then
            State = DOWNLOAD_SECTION_STATES.REQUESTING
            Status = PROCESS_STATE.RUNNING
            Run()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Ferma il processo in esecuzione
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function [Stop]() As Boolean
        If Bw IsNot Nothing Then Bw.Close()
        Status = PROCESS_STATE.STOPPED
        ProcessEnd()
        Return True
    End Function

    ''' <summary>
    ''' Operazioni ripetute all'interno del processo
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Run()
        Dim Cmd As GenIOCommand = Nothing
        State = DOWNLOAD_SECTION_STATES.REQUESTING
        ' With no connection nothing is sent and no timeout is started, so the process just waits.
        If Not oDevice.IsConnected Then Exit Sub
        Select Case State

            Case DOWNLOAD_SECTION_STATES.REQUESTING
                'Invio la richiesta delle informazioni della sezione indicata
                Dim SizeBytes() As Byte = BitConverter.GetBytes(Me.FileSize)
                Cmd = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.PRESENTATION_READ, ActiveSection)
                ' The timer is started before the write, so a reply that arrives at once still
                ' finds it running and its StopTimeout takes effect.
                StartTimeout()
                oDevice.Write(GenIOCommandsManager.Instance().DoPackage(Cmd))
        End Select

    End Sub

    Private Sub oDevice_ConnectionError(Sender As Object) Handles oDevice.ConnectionError
        [Stop]()
    End Sub

    Private Sub oDevice_IncommingData(Sender As Object, Data As List(Of Byte)) Handles oDevice.IncommingData
        Static Cmd As GenIOCommand = Nothing
        Dim PacketLength As UInt16
        ' Any reply cancels the pending timeout. Each following request starts a new one.
        StopTimeout()
        Select Case State
            Case DOWNLOAD_SECTION_STATES.REQUESTING

                'Risposta con informazioni della sezione richiesta
                With InfoSect
                    .Id = Data(1)
                    .Enabled = Data(2)
                    ' Fields arrive most-significant byte first, so the bytes are reversed before
                    ' BitConverter reads them in host order. For example, 00 00 10 00 gives 4096.
                    .Size = BitConverter.ToUInt32(Data.Skip(3).Take(4).Reverse.ToArray, 0)
                    .PacketSize = BitConverter.ToUInt16(Data.Skip(7).Take(2).Reverse.ToArray, 0)
                    ' Example: Size 1000 with PacketSize 256 gives 3 full packets and a remainder
                    ' of 232, so PacketsToRead becomes 4. Size 1024 gives exactly 4 and no extra
                    ' packet.
                    .PacketsToRead = .Size \ .PacketSize
                    .LastPacketSize = .Size Mod .PacketSize
                    ToReceive = .Size
                    Received = 0
                    If (.LastPacketSize > 0) Then .PacketsToRead += 1
                    MaxProgress = .PacketsToRead
                    Progress = 0
                    PacketLength = InfoSect.PacketSize
                End With
                ' Any nonzero byte at index 2 converts to True.
                If Not InfoSect.Enabled Then
                    'Da questa sezione non si può scaricare
                    'Operazione non permessa
                    Log.Error(My.Resources.GenIOMsg.LogSecDownNotAllow)
                    UIMessage = (My.Resources.GenIOMsg.LogSecDownNotAllow)
                    State = DOWNLOAD_SECTION_STATES.NOT_ALLOWED
                    [Stop]()
                Else
                    'Operazione permessa 
                    UIMessage = (My.Resources.GenIOMsg.SecDownloading)
                    ' A resumed download asks for the packets after those already in the file.
                    PacketsRead = FromPacket
                    ' The file is opened only once the section is allowed, so a refused section
                    ' leaves any existing file as it was.
                    OpenFile()
                    ' State changes before the request goes out, so the reply is handled by the
                    ' RECEIVING branch.
                    State = DOWNLOAD_SECTION_STATES.RECEIVING
                    Cmd = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.TRANSFER_READ, ActiveSection, PacketsRead)
                    StartTimeout()
                    oDevice.Write(GenIOCommandsManager.Instance().DoPackage(Cmd))

                End If

            Case DOWNLOAD_SECTION_STATES.RECEIVING
                'Completo il blocco da ricevere attuale
                'Aspetto la ricezione e concludo l'attuale blocco
                System.Threading.Thread.Sleep(5)
                ' Byte 4 is 1 for a good packet. The payload starts at index 5, and everything
                ' after it is written. Any other value ends the download and keeps what was
                ' written so far.
                If (Data(4) = 1) Then
                    Bw.Write(Data.ToArray, 5, Data.Count - 5)
                    Received += (Data.Count - 5)
                    PacketsRead += 1
                    Progress = PacketsRead
                    ' Packet indexes run from 0 to PacketsToRead - 1. The last packet is written
                    ' as received, without checking it against LastPacketSize.
                    If (PacketsRead < InfoSect.PacketsToRead) Then
                        Cmd = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.TRANSFER_READ, ActiveSection, PacketsRead)
                        StartTimeout()
                        oDevice.Write(GenIOCommandsManager.Instance().DoPackage(Cmd))
                    Else
                        'Ricezione completata
                        State = DOWNLOAD_SECTION_STATES.IDLE
                        Log.Info(My.Resources.GenIOMsg.LogSecDownCompleted)
                        UIMessage = (My.Resources.GenIOMsg.LogSecDownCompleted)
                        CloseFile()
                        [Stop]()
                    End If

                Else
                    Log.Error(My.Resources.GenIOMsg.LogSecDownErrorRead)
                    UIMessage = (My.Resources.GenIOMsg.LogSecDownErrorRead)
                    CloseFile()
                    [Stop]()
                End If
        End Select

    End Sub

    Private Sub OpenFile()
        ' FromPacket 0 starts a new file. Any other value appends to the existing file, and
        ' FileMode.Append creates it if it is missing.
        If Me.FromPacket = 0 Then
            If (IO.File.Exists(Me.FileName)) Then
                IO.File.Delete(Me.FileName)
            End If
            Me.Fs = New IO.FileStream(Me.FileName, IO.FileMode.Create)
        Else
            Me.Fs = New IO.FileStream(Me.FileName, IO.FileMode.Append)
        End If
        Bw = New IO.BinaryWriter(Me.Fs)
    End Sub

    Private Sub CloseFile()
        If Bw IsNot Nothing Then Bw.Close()
    End Sub

End Class
