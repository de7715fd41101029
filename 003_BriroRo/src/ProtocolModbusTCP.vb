''' <summary>
''' Builds Modbus TCP request frames and parses response frames byte by byte. Each encoder starts
''' with the MBAP header: transaction id, protocol id 0, and a length that counts the bytes after
''' it. Then come the unit id, the function code and the 16-bit fields, all put in big-endian order
''' by Swap. Decode keeps ProtocolState, ProtocolLength and RxPacket between calls, so a response
''' may arrive in several chunks. It fills a fresh MBPacket, then raises OnPacketReceived for a
''' normal reply or OnException when the function code carries the exception bit.
''' </summary>
Public Class ProtocolModbusTCP
    ''' <summary>
    ''' The packet being filled by Decode. A new MBPacket replaces it after the first two header
    ''' bytes of each frame, and the event argument is this same object.
    ''' </summary>
    Public Property RxPacket As MBPacket
        Get
            Return _RxPacket
        End Get
        Set(value As MBPacket)
            _RxPacket = value
        End Set
    End Property
    Private _RxPacket As MBPacket
    Public Event OnPacketReceived(Sender As Object, MBPacket As MBPacket)
    ''' <summary>
    ''' Raised by Decode with the exception code, read from the byte after a function code whose
    ''' high bit is set and cast to EXCEPTIONS.
    ''' </summary>
    Public Event OnException(Sender As Object, MBPacket As MBPacket, IdException As EXCEPTIONS)
    ''' <summary>
    ''' Values 1 to 6 and 10 are Modbus exception codes a server can return. Decode casts any
    ''' received code to this type, whether it is listed here or not.
    ''' </summary>
    Public Enum EXCEPTIONS
        ILLEGAL_FUNCION = 1
        ILLEGAL_DATA_ADDRESS = 2
        ILLEGAL_DATAVALUE = 3
        SLAVE_DEVICE_FAILURE = 4
        ACK = 5
        SLAVE_IS_BUSY = 6
        GATE_PATH_UNAVAILABLE = 10
        NO_CONNECTED = 253
        CONNECTION_LOST = 254
        TIMEOUT = 255
        OFFSET = 128
        SEND_FAULT = 100
    End Enum
    'Protocol variables
    Private ProtocolState As Integer
    ''' <summary>
    ''' Scratch value that assembles each big-endian 16-bit header field from its high and low
    ''' bytes.
    ''' </summary>
    Private ProtocolUShort As UShort
    ''' <summary>
    ''' Bytes still owed by the current frame, taken from the MBAP length field; reaching 0
    ''' completes the frame.
    ''' </summary>
    Private ProtocolLength As UShort
    ''' <summary>
    ''' Next write position in RxPacket.Data.
    ''' </summary>
    Private ProtocolIndexData As UShort
    ''' <summary>
    ''' Standard Modbus function codes. EncodeHeadWrite relies on the multiple-write codes being the
    ''' ones numbered 15 and above.
    ''' </summary>
    Public Enum FUNCTIONS
        READCOILS = 1
        READ_DISCRETE_INPUTS = 2
        READ_HOLDING_REGISTERS = 3
        READ_INPUT_REGISTERS = 4
        WRITE_SINGLE_COIL = 5
        WRITE_SINGLE_REGISTER = 6
        WRITE_MULTIPLE_COILS = 15
        WRITE_MULTIPLE_REGISTERS = 16
        READWRITE_MULTIPLE_REGISTERS = 23
    End Enum
    ''' <summary>
    ''' Set True when Decode completes a normal reply and cleared when the next frame begins.
    ''' </summary>
    Dim ProtocolReceived As Boolean

    Public Sub New()
    End Sub
#Region "Encoders"
    ''' <summary>
    ''' Id is converted to UShort for EncodeHeadRead. Example: Id 1, Unit 1, StartAddress 0 and
    ''' numInputs 8 give 00 01 00 00 00 06 01 01 00 00 00 08.
    ''' </summary>
    Public Function ReadCoils(Id As Integer, Unit As Byte, StartAddress As UShort,
                                      numInputs As UShort) As Byte()
        Return EncodeHeadRead(Id, Unit, StartAddress, numInputs, FUNCTIONS.READCOILS)
    End Function
    Public Function ReadInputRegisters(Id As Integer, Unit As Byte, StartAddress As UShort,
                                      numInputs As UShort) As Byte()
        Return EncodeHeadRead(Id, Unit, StartAddress, numInputs, FUNCTIONS.READ_INPUT_REGISTERS)
    End Function
    Public Function WriteSingleCoils(Id As Integer, Unit As Byte, StartAddress As UShort, OnOff As Boolean) As Byte()
        Dim Output() As Byte = EncodeHeadWrite(Id, Unit, StartAddress, 1, 1, FUNCTIONS.WRITE_SINGLE_COIL)
        ' The coil value goes out as 0xFF00 for on and 0x0000 for off; byte 11 stays 0 from the
        ' header padding.
        If OnOff Then Output(10) = 255 Else Output(10) = 0
        Return Output
    End Function
    ''' <summary>
    ''' Values holds coil bits already packed into bytes. NumBits is sent as the coil quantity and
    ''' Values.Length as the byte count.
    ''' </summary>
    Public Function WriteMultipleCoils(Id As Integer, Unit As Byte, StartAddress As UShort, NumBits As UShort, Values As Byte()) As Byte()
        Dim NumBytes As Byte
        NumBytes = CByte(Values.Length)

        ' The + 2 makes the header's length field count the quantity word as well as the data;
        ' EncodeHeadWrite subtracts it again for the byte-count field.
        Dim Output() As Byte = EncodeHeadWrite(Id, Unit, StartAddress, NumBits, NumBytes + 2, FUNCTIONS.WRITE_MULTIPLE_COILS)
        Array.Copy(Values, 0, Output, 13, NumBytes)
        Return Output
    End Function
    Public Function WriteSingleRegister(Id As Integer, Unit As Byte, StartAddress As UShort, Values As Byte()) As Byte()
        Dim Output() As Byte = EncodeHeadWrite(Id, Unit, StartAddress, 1, 1, FUNCTIONS.WRITE_SINGLE_REGISTER)
        ' Values(0) goes out as the register's high byte and Values(1) as its low byte, so the
        ' caller supplies them in big-endian order.
        Output(10) = Values(0)
        Output(11) = Values(1)

        Return Output
    End Function
    Public Function WriteMultipleRegisters(Id As Integer, Unit As Byte, StartAddress As UShort, Values As Byte()) As Byte()
        Dim NumBytes As UShort = CUShort(Values.Length)
        ' An odd byte count is rounded up to a whole register. Example: 3 value bytes give
        ' NumBytes 4, a quantity of 2 registers, a byte count of 4 and a 17-byte frame whose last
        ' byte stays 0.
        If NumBytes Mod 2 > 0 Then NumBytes += 1
        Dim Output() As Byte = EncodeHeadWrite(Id, Unit, StartAddress, System.Math.Round(NumBytes / 2), NumBytes + 2, FUNCTIONS.WRITE_MULTIPLE_REGISTERS)
        Array.Copy(Values, 0, Output, 13, Values.Length)
        Return Output
    End Function


    ''' <summary>
    ''' Produces the fixed 12-byte read request; the length field 6 counts the unit id, function,
    ''' start address and quantity.
    ''' </summary>
    Private Function EncodeHeadRead(id As UShort, unit As Byte, startAddress As UShort, length As UShort, Func As FUNCTIONS) As Byte()
        Dim ListUsb As New List(Of Byte)
        ListUsb.AddRange(Swap(BitConverter.GetBytes(id))) 'TRANSACTION IDENTIFIER FOR SYNCHRONIZATION BETWEEN SERVER AND CLIENT
        ListUsb.AddRange(Swap(BitConverter.GetBytes(0US))) ''patrones para reconocer el comienzo de mensaje 
        ListUsb.AddRange(Swap(BitConverter.GetBytes(6US)))
        ListUsb.Add(unit) 'SLAVE UNIT MODBUS TCP
        ListUsb.Add(CByte(Func))
        ListUsb.AddRange(Swap(BitConverter.GetBytes(startAddress))) 'DATA ADDRESS = HIGH,LOW
        ListUsb.AddRange(Swap(BitConverter.GetBytes(length))) 'QUANTITY

        Return ListUsb.ToArray
    End Function
    ''' <summary>
    ''' Lays out the header up to the start address (10 bytes), and adds quantity and byte count
    ''' (NumBytes - 2) for multiple-write functions. It then pads with zeros to 11 + NumBytes bytes,
    ''' so callers write their values in place: at index 10 for single writes and 13 for multiple
    ''' writes. The length field 5 + NumBytes equals the frame size minus the six MBAP bytes before
    ''' the unit id.
    ''' </summary>
    Public Function EncodeHeadWrite(id As UShort, unit As Byte, startAddress As UShort, NumData As UShort, NumBytes As UShort, Func As FUNCTIONS) As Byte()
        Dim ListUsb As New List(Of Byte)
        ListUsb.AddRange(Swap(BitConverter.GetBytes(id))) 'TRANSACTION IDENTIFIER FOR SYNCHRONIZATION BETWEEN SERVER AND CLIENT
        ListUsb.AddRange(Swap(BitConverter.GetBytes(0US))) ''patrones para reconocer el comienzo de mensaje 
        ListUsb.AddRange(Swap(BitConverter.GetBytes(CUShort(5 + NumBytes))))
        ListUsb.Add(unit) 'SLAVE UNIT MODBUS TCP
        ListUsb.Add(CByte(Func))
        ListUsb.AddRange(Swap(BitConverter.GetBytes(startAddress))) 'DATA ADDRESS = HIGH,LOW
        If Func >= FUNCTIONS.WRITE_MULTIPLE_COILS Then
            ListUsb.AddRange(Swap(BitConverter.GetBytes(NumData)))
            ListUsb.Add(NumBytes - 2)
        End If
        ' The loop bound is inclusive: with NumBytes 1 it appends indices 10 and 11, giving a
        ' 12-byte single-write frame.
        For Index As Integer = ListUsb.Count To 10 + NumBytes
            ListUsb.Add(0)
        Next
        Return ListUsb.ToArray
    End Function
#End Region

#Region "Decoder"
    ''' <summary>
    ''' BitConverter returns bytes in machine order, so on a little-endian host reversing them gives
    ''' the big-endian order Modbus TCP uses. The input array is reversed in place and returned.
    ''' </summary>
    Private Function Swap(Src() As Byte) As Byte()
        Array.Reverse(Src)
        Return Src
    End Function
    ''' <summary>
    ''' Consumes Datos one byte at a time, carrying on from where the previous call stopped. Returns
    ''' True as soon as a frame or an exception completes, leaving the rest of Datos unread in this
    ''' call; otherwise returns False.
    ''' </summary>
    Friend Function Decode(Datos As List(Of Byte)) As Boolean
        For I As Integer = 0 To Datos.Count - 1
            Select Case ProtocolState
                Case 0
                    ProtocolReceived = False
                    ProtocolUShort = Datos(I) * 256
                    ProtocolState = 1
                    Continue For
                Case 1
                    ProtocolUShort += Datos(I)
                    RxPacket = New MBPacket
                    RxPacket.Transaction = ProtocolUShort
                    ProtocolState = 2
                    Continue For
                Case 2
                    ProtocolUShort = Datos(I) * 256
                    ProtocolState = 3
                    Continue For
                Case 3
                    ProtocolUShort += Datos(I)
                    RxPacket.ProtocolId = ProtocolUShort
                    ProtocolState = 4
                    Continue For
                Case 4
                    ProtocolUShort = Datos(I) * 256
                    ProtocolState = 5
                    Continue For
                Case 5
                    ProtocolUShort += Datos(I)
                    ' A length under 3 cannot hold unit id, function and one more byte, so the
                    ' header is dropped and the next byte starts a new frame.
                    If ProtocolUShort < 3 Then
                        ProtocolState = 0
                        Continue For
                    End If
                    ' DataLength holds the MBAP length only until state 8 replaces it with the
                    ' byte count.
                    RxPacket.DataLength = ProtocolUShort
                    ProtocolLength = ProtocolUShort
                    ProtocolState = 6
                    Continue For
                Case 6
                    RxPacket.UnitId = Datos(I)
                    ProtocolLength -= 1
                    ProtocolState = 7
                    Continue For
                Case 7
                    RxPacket.Func = Datos(I)
                    ' A set high bit marks an exception reply, e.g. 0x83 becomes function 3 with
                    ' IsException True.
                    If (Datos(I) And &H80) = &H80 Then
                        RxPacket.Func = (RxPacket.Func And Not &H80)
                        RxPacket.IsException = True
                    Else
                        RxPacket.IsException = False
                    End If

                    ProtocolLength -= 1
                    ProtocolState = 8
                    Continue For
                Case 8
                    If RxPacket.IsException Then
                        ProtocolState = 0
                        RxPacket.ExceptionId = Datos(I)
                        ' The exception code ends the frame whatever the header length says, and
                        ' the decoder is already back at state 0 for the next frame.
                        RaiseEvent OnException(Me, RxPacket, CType(RxPacket.ExceptionId, EXCEPTIONS))
                        Return True
                    Else
                        RxPacket.DataLength = Datos(I)
                    End If

                    ProtocolIndexData = 0
                    ' Data is sized from the byte count, so a count of 0 gives an empty array.
                    ReDim RxPacket.Data(RxPacket.DataLength - 1)
                    ProtocolLength -= 1
                    ' ProtocolLength has now had the unit id, function and count taken off, so 0
                    ' means the header announced no data bytes.
                    If ProtocolLength = 0 Then
                        ProtocolReceived = True
                        ProtocolState = 0
                        RaiseEvent OnPacketReceived(Me, RxPacket)
                        Return True
                    End If
                    ProtocolState = 9
                    Continue For
                Case 9
                    ' Bytes beyond the byte count are still consumed, to stay in step with the
                    ' MBAP length, but are not stored. Example: length 7 with byte count 4 leaves
                    ' exactly 4 data bytes.
                    If ProtocolIndexData < RxPacket.Data.Length Then
                        RxPacket.Data(ProtocolIndexData) = Datos(I)
                    End If
                    ProtocolIndexData += 1
                    ProtocolLength -= 1
                    ' The header length, not the byte count, decides where the frame ends.
                    If ProtocolLength = 0 Then
                        ProtocolReceived = True
                        ProtocolState = 0
                        RaiseEvent OnPacketReceived(Me, RxPacket)
                        Return True
                    End If
            End Select
        Next
        Return False
    End Function
    ''' <summary>
    ''' One decoded Modbus TCP reply, filled field by field by Decode.
    ''' </summary>
    Public Class MBPacket
        Public Property Transaction As UShort
            Get
                Return _Transaction
            End Get
            Set(value As UShort)
                _Transaction = value
            End Set
        End Property
        Private _Transaction As UShort

        Public Property ProtocolId As UShort
            Get
                Return _ProtocolId
            End Get
            Set(value As UShort)
                _ProtocolId = value
            End Set
        End Property
        Private _ProtocolId As UShort

        Public Property Length As UShort
            Get
                Return _Length
            End Get
            Set(value As UShort)
                _Length = value
            End Set
        End Property
        Private _Length As UShort

        Public Property UnitId As Byte
            Get
                Return _UnitId
            End Get
            Set(value As Byte)
                _UnitId = value
            End Set
        End Property
        Private _UnitId As Byte
        Public Property Func As FUNCTIONS
            Get
                Return _Func
            End Get
            Set(value As FUNCTIONS)
                _Func = value
            End Set
        End Property
        Private _Func As FUNCTIONS

        Public Property IsException As Boolean
            Get
                Return _IsException
            End Get
            Set(value As Boolean)
                _IsException = value
            End Set
        End Property
        Private _IsException As Boolean

        Public Property ExceptionId As Byte
            Get
                Return _ExceptionId
            End Get
            Set(value As Byte)
                _ExceptionId = value
            End Set
        End Property
        Private _ExceptionId As Byte

        ''' <summary>
        ''' Holds the MBAP length while the header is parsed and the reply's byte count once state 8
        ''' runs; for an exception reply it keeps the MBAP length.
        ''' </summary>
        Public Property DataLength As UShort
            Get
                Return _DataLength
            End Get
            Set(value As UShort)
                _DataLength = value
            End Set
        End Property
        Private _DataLength As UShort
        ''' <summary>
        ''' Reply data bytes, sized by DataLength and filled in arrival order.
        ''' </summary>
        Public Data() As Byte
    End Class
#End Region
End Class
