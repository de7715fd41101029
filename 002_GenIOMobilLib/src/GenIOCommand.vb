''' <summary>
''' Holds one outgoing device command as a command byte plus an ordered list of parameter bytes,
''' with nested enums naming the byte values used for command codes and a status parameter. The
''' constructors only fill Command and Params. Packing into a frame happens in
''' GenIOCommandsManager.DoPackage, which writes Command first and then Params in insertion order.
''' The overloads that take a UInt16 index write it as two bytes, high byte first on a little-endian
''' host.
''' </summary>
Public Class GenIOCommand

    Public Property Command As GENIO_COMMANDS
    ''' <summary>
    ''' It is created with the instance so every constructor can append to it directly, and the
    ''' order of the Add calls is the order DoPackage emits the bytes.
    ''' </summary>
    Public Property Params As New List(Of Byte)

    Public Sub New()

    End Sub
    Public Enum BRIDGE_COMMANDS As Byte
        GET_DEVICES = &H36
        SET_DEVICE = &H37
    End Enum
    Public Enum GENIO_COMMANDS As Byte

        STATUS = &H54 ' TRANSACTION READ 2 BYTES. ACTIONS | STATUS. 
        OUTPUT_ON = &H53 ' 3 BYTES.
        OUTPUT_OFF = &H73 ' 3 BYTES.
        ACTION = &H41                       ' TRANSACTION WRITE 3 BYTES ACTIONS | PARAMETERS exec. GT, GL, GTE, GE, EQ, NE, LT, LE, AT, SINCE. 

        CONTADORES = &H43 ' simple command
        ERRORES = &H45 'simple command
        ERRORES_DATE = &H44
        ERRORES_EXTENDED_HEADER = &H46
        ERRORES_EXTENDED_DATA = &H66

        API_CALL = &H38
        ''' <summary>
        ''' This equals API_CALL with the top bit set, the same &amp;H80 offset seen between the
        ''' read and write codes in SECTIONS_COMMANDS.
        ''' </summary>
        API_ANSWER = &HB8


    End Enum

    Public Enum UPLOAD_FIRMWARE_COMMANDS As Byte
        SYNCHRO = &H65
        SYNCHRO_MULTI = &H6C
        DELETE = &H66
        CHECKSUM = &H6A
        FUSES = &H67
        GETLASTPACKET = &H68
    End Enum
    Public Enum PARAMETERS_COMMANDS As Byte
        TRANSACTION = &H78
        GET_PARAMETERS = &H61
        SET_PARAMETERS = &H62
    End Enum

    Public Enum SECTIONS_COMMANDS As Byte
        INFORMATION = &H33
        PRESENTATION_READ = &H34
        PRESENTATION_WRITE = &HB4
        TRANSFER_READ = &H35
        TRANSFER_WRITE = &HB5
    End Enum

    Public Enum PARAMETERS As Byte

        STATUS_DISABLED = &H0
        STATUS_OFFLINE = &H1
        STATUS_ONLINE = &H25
    End Enum


    Public Sub New(Command As Byte, Param As Byte)
        Me.Command = Command
        Params.Add(Param)

    End Sub
    Public Sub New(Command As Byte, Param As Byte, Params() As Byte)

        Me.Command = Command
        Me.Params.Add(Param)
        For Each i In Params
            Me.Params.Add(i)
        Next

    End Sub

    ''' <summary>
    ''' When no bytes are passed, Params stays empty and the packaged command is the single Command
    ''' byte.
    ''' </summary>
    Public Sub New(Command As Byte, ParamArray Params() As Byte)

        Me.Command = Command

        For Each i In Params
            Me.Params.Add(i)
        Next

    End Sub

    ''' <summary>
    ''' For example, Index &amp;H0102 on a little-endian host gives GetBytes {&amp;H02, &amp;H01},
    ''' so Params begins &amp;H01, &amp;H02, followed by the Params array.
    ''' </summary>
    Public Sub New(Command As Byte, Index As UInt16, Params() As Byte)
        Me.Command = Command
        Dim IndexBytes = BitConverter.GetBytes(Index)
        Me.Params.Add(IndexBytes(1))
        Me.Params.Add(IndexBytes(0))
        For Each i In Params
            Me.Params.Add(i)
        Next

    End Sub

    Public Sub New(Command As Byte, Param As Byte, Index As UInt16)
        Me.Command = Command
        Params.Add(Param)
        Dim IndexBytes = BitConverter.GetBytes(Index)
        Params.Add(IndexBytes(1))
        Params.Add(IndexBytes(0))
    End Sub

    ''' <summary>
    ''' The layout is Param, index high byte, index low byte, then Data; the three-argument overload
    ''' above is this same layout with no data.
    ''' </summary>
    Public Sub New(Command As Byte, Param As Byte, Index As UInt16, Data() As Byte)
        Me.Command = Command
        Params.Add(Param)
        Dim IndexBytes = BitConverter.GetBytes(Index)
        Params.Add(IndexBytes(1))
        Params.Add(IndexBytes(0))
        For Each i In Data
            Params.Add(i)
        Next
    End Sub

End Class
