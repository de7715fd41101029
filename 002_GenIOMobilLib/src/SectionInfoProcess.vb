Imports NLog

''' <summary>
''' Processo per ottenere informazioni su una determinata sezione
''' </summary>
''' <remarks></remarks>
Public Class SectionInfoProcess
    Inherits GenIOProcess

    ''' <summary>
    ''' Values taken from byte 9 of the reply. TIMEOUT is also set locally when no reply arrives.
    ''' </summary>
    Public Enum SECTION_STATE
        EMPTY = 0
        FILLED
        [ERROR]
        BUSY
        TIMEOUT
    End Enum

    ''' <summary>
    ''' Taken from byte 10 without checking, so an unlisted byte is kept as its raw number.
    ''' READWRITE equals READ Or WRITE (1 Or 2), and READWRITE_SIGNED adds the value 4.
    ''' </summary>
    Public Enum SECTION_ACCESS_MODE
        NONE = 0
        READ
        WRITE
        READWRITE
        READWRITE_SIGNED = 7

    End Enum


    Public Property Id As Byte

    Private _Enabled As Boolean
    ''' <summary>
    ''' Indica se la sezione è abilitata per eseguire upload e download
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
            NotifyPropertyChanged("Enabled")
        End Set
    End Property

    Private _Size As UInt32
    ''' <summary>
    ''' Dimensione in Byte della Sezione
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Size As UInt32
        Get
            Return _Size
        End Get
        Set(value As UInt32)
            _Size = value
            NotifyPropertyChanged("Size")
        End Set
    End Property

    Private _PacketSize As UInt32
    ''' <summary>
    ''' Dimensione del pacchetto
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PacketSize As UInt32

        Get
            Return _PacketSize
        End Get
        Set(value As UInt32)
            _PacketSize = value
            NotifyPropertyChanged("PacketSize")
        End Set

    End Property

    Private _FilledSize As UInt32
    ''' <summary>
    ''' Grandezza in byte del file presente nella sezione attiva
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FilledSize As UInt32
        Get
            Return _FilledSize
        End Get
        Set(value As UInt32)
            _FilledSize = value
            NotifyPropertyChanged("FilledSize")
        End Set
    End Property


    Private _SectionState As SECTION_STATE
    ''' <summary>
    ''' Stato della sezione
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SectionState As SECTION_STATE
        Get
            Return _SectionState
        End Get
        Set(value As SECTION_STATE)
            _SectionState = value
            NotifyPropertyChanged("SectionState")
        End Set
    End Property

    Private _Mode As SECTION_ACCESS_MODE
    ''' <summary>
    ''' Indica se la memoria è modificabile e leggibile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Mode As SECTION_ACCESS_MODE
        Get
            Return _Mode
        End Get
        Set(value As SECTION_ACCESS_MODE)
            _Mode = value
            NotifyPropertyChanged("Mode")
        End Set
    End Property

    ''' <summary>
    ''' Identificativo del dispositivo che contiene il firmware attivo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BoardId As UInt16

    ''' <summary>
    ''' Inizializza una nuova istanza della classe
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <remarks></remarks>
    Sub New(Device As GenIODevice, ActiveSection As Integer)
        Id = ActiveSection
        Me.oDevice = Device
        Me.oDevice = Device
        AddHandler OnTimeout, AddressOf IsTimeout
    End Sub

    ''' <summary>
    ''' Libera la comunicazione
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearDevice()
        ' Afterwards Start returns False, because it requires a device.
        If oDevice IsNot Nothing Then
            oDevice = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Avvia il processo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Start() As Boolean
        If oDevice Is Nothing Then Return False
        oDevice.SetProtocol(GenIODevice.PROTOCOL_TYPES.EXTENDED, 1)
        ' The single request waits three times the default timeout.
        Timeout = DefaultTimeout * 3
        If oDevice.Connect() Then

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
        Status = PROCESS_STATE.STOPPED
        ProcessEnd()
        Return True
    End Function

    ''' <summary>
    ''' Controlla se il tempo è scaduto 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub IsTimeout(Ntries As Integer)
        Log.Error("Operation Timeout")
        ' SectionState is set before Stop, so listeners see why the process ended. The other
        ' properties keep their previous values.
        SectionState = SECTION_STATE.TIMEOUT
        [Stop]()
    End Sub

    ''' <summary>
    ''' Operazioni ripetute all'interno del processo
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Run()
        Dim Cmd As GenIOCommand = Nothing
        ' One request for section Id. The process ends with the first reply or with a timeout.
        Cmd = New GenIOCommand(GenIOCommand.SECTIONS_COMMANDS.INFORMATION, Id)
        StartTimeout()
        oDevice.Write(GenIOCommandsManager.Instance.DoPackage(Cmd))

    End Sub

    Private Sub oDevice_IncommingData(Sender As Object, Data As List(Of Byte)) Handles oDevice.IncommingData
        Dim Cmd As GenIOCommand = Nothing
        ' Spegne il timeout
        StopTimeout()
        ' Reply layout: index 2 is the enabled flag, 3-6 size, 7-8 packet size, 9 state, 10 mode,
        ' 11-14 filled size and 15-16 board id. Multi-byte fields are most-significant first,
        ' hence Reverse. A reply shorter than 17 bytes makes one of these reads throw. Index 1 is
        ' not read, so Id stays as given to the constructor.
        Enabled = Data(2)
        Size = BitConverter.ToUInt32(Data.Skip(3).Take(4).Reverse.ToArray, 0)
        PacketSize = BitConverter.ToUInt16(Data.Skip(7).Take(2).Reverse.ToArray, 0)
        SectionState = Data(9)
        Mode = Data(10)
        FilledSize = BitConverter.ToUInt32(Data.Skip(11).Take(4).Reverse.ToArray, 0)
        BoardId = BitConverter.ToUInt16(Data.Skip(15).Take(2).Reverse.ToArray, 0)

        ' Stop runs only after every property is set, so listeners see the new values before the
        ' process ends.
        [Stop]()
    End Sub

End Class
