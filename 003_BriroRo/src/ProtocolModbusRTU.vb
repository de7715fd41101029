''' <summary>
''' Builds a fixed Modbus RTU read-holding-registers request and parses the matching reply from a
''' byte stream. Encode resets the decoder, then emits the slave address, function 3, start register
''' 0, quantity 50 and the CRC-16 with its low byte first. Decode gathers address, function, byte
''' count and data into Frame while copying the data bytes into Payload. It then recomputes CRC16
''' over Frame and compares the result with the two received CRC bytes. State persists across Decode
''' calls, so a reply may arrive in pieces. SlaveAddress, set by SetAddress, is both the address
''' sent and the only first byte Decode accepts.
''' </summary>
Public Class ProtocolModbusRTU
    Implements IProtocol

    Const READ_HOLDING_REGISTERS As Byte = 3
    Private Property SlaveAddress As Byte
        Get
            Return _SlaveAddress
        End Get
        Set(value As Byte)
            _SlaveAddress = value
        End Set
    End Property
    Private _SlaveAddress As Byte

    ''' <summary>
    ''' Decoder position: 0 waits for the slave address, 1 for the function code, 2 for the byte
    ''' count, 3 for data, and 4 and 5 for the CRC low and high bytes.
    ''' </summary>
    Private Property State As Integer
        Get
            Return _State
        End Get
        Set(value As Integer)
            _State = value
        End Set
    End Property
    Private _State As Integer

    ''' <summary>
    ''' Data bytes still expected; as a Byte, a reply's count is 0 to 255.
    ''' </summary>
    Private Property InLen As Byte
        Get
            Return _InLen
        End Get
        Set(value As Byte)
            _InLen = value
        End Set
    End Property
    Private _InLen As Byte

    Private Property CrcLow As Byte
        Get
            Return _CrcLow
        End Get
        Set(value As Byte)
            _CrcLow = value
        End Set
    End Property
    Private _CrcLow As Byte

    Private Property CrcHigh As Byte
        Get
            Return _CrcHigh
        End Get
        Set(value As Byte)
            _CrcHigh = value
        End Set
    End Property
    Private _CrcHigh As Byte

    ''' <summary>
    ''' Every byte of the current reply except the CRC, which is exactly the input CRC16 is
    ''' recomputed over.
    ''' </summary>
    Private Property Frame As List(Of Byte)
        Get
            Return _Frame
        End Get
        Set(value As List(Of Byte))
            _Frame = value
        End Set
    End Property
    Private _Frame As List(Of Byte)


    Public Property Payload As List(Of Byte) Implements IProtocol.Payload
        Get
            Return _Payload
        End Get
        Set(value As List(Of Byte))
            _Payload = value
        End Set
    End Property
    Private _Payload As List(Of Byte)

    Public Property HasDummyData As Boolean Implements IProtocol.HasDummyData
        Get
            Return _HasDummyData
        End Get
        Set(value As Boolean)
            _HasDummyData = value
        End Set
    End Property
    Private _HasDummyData As Boolean

    Public Property DummyData As String Implements IProtocol.DummyData
        Get
            Return _DummyData
        End Get
        Set(value As String)
            _DummyData = value
        End Set
    End Property
    Private _DummyData As String

    Public Sub SetAddress(Address As UShort) Implements IProtocol.SetAddress
        ' CByte requires Address to be 0 to 255.
        SlaveAddress = CByte(Address)
    End Sub

    Public Function Encode(DataIn As List(Of Byte)) As List(Of Byte) Implements IProtocol.Encode
        Dim ListUsb As New List(Of Byte)
        Dim CrcCalc As Byte()

        ' Restarting the decoder here drops any half-parsed reply, so the next bytes read are
        ' matched as the answer to this request.
        State = 0
        If Payload IsNot Nothing Then Payload.Clear()

        ListUsb.Add(SlaveAddress)
        ListUsb.Add(READ_HOLDING_REGISTERS)
        ListUsb.Add(0)
        ListUsb.Add(0)
        ListUsb.Add(0)
        ' Start address 0x0000 and quantity 0x0032 = 50 registers, each field written high byte
        ' first.
        ListUsb.Add(50)
        CrcCalc = CRC16(ListUsb.ToArray)
        ' Modbus RTU sends the CRC low byte before the high byte, and CRC16 already returns them
        ' in that order.
        ListUsb.Add(CrcCalc(0))
        ListUsb.Add(CrcCalc(1))

        Return ListUsb
    End Function

    ''' <summary>
    ''' Standard Modbus CRC-16: start at 0xFFFF, XOR in each byte, then do eight right shifts,
    ''' XORing the reflected polynomial 0xA001 whenever a 1 bit falls out. The check string
    ''' "123456789" gives 0x4B37, returned as {0x37, 0x4B}.
    ''' </summary>
    Private Function CRC16(ByVal data As Byte()) As Byte()
        Dim crc As UShort = &HFFFFUS
        Dim Polynomial As UShort = &HA001US
        Dim shift As Integer = 0
        Dim dat As UShort = 0
        Dim Lsb As Byte = 0
        Dim Msb As Byte = 0

        For i As Integer = 0 To data.Length - 1
            dat = data(i)
            crc = crc Xor dat
            For j As Integer = 0 To 7
                shift = crc And &H1
                crc = crc >> 1

                ' shift is 0 or 1, and the implicit conversion treats 1 as True.
                If shift Then
                    crc = crc Xor Polynomial
                End If
            Next
        Next

        Msb = CByte((crc >> 8) And (&HFFUS))
        Lsb = CByte((crc) And (&HFFUS))

        Return {Lsb, Msb}
    End Function


    Public Function Decode(DataIn As List(Of Byte)) As Boolean Implements IProtocol.Decode
        For Each ByteTemp In DataIn
            Select Case State
                Case 0
                    ' Bytes other than the slave address are skipped, so noise before a reply is
                    ' ignored.
                    If ByteTemp = SlaveAddress Then
                        Frame = New List(Of Byte)
                        Frame.Add(ByteTemp)
                        State += 1
                    End If
                Case 1
                    If ByteTemp = READ_HOLDING_REGISTERS Then
                        Frame.Add(ByteTemp)
                        State += 1
                    Else
                        ' Any other function code, including an exception reply with the high bit
                        ' set, abandons the frame; this byte is not rechecked as an address.
                        State = 0
                    End If
                Case 2
                    InLen = ByteTemp
                    Frame.Add(ByteTemp)
                    State += 1
                    Payload = New List(Of Byte)
                    ' A count of 0 has no data bytes: the CRC follows at once.
                    If InLen = 0 Then State += 1
                Case 3
                    Payload.Add(ByteTemp)
                    Frame.Add(ByteTemp)
                    InLen -= 1
                    If InLen = 0 Then State += 1
                Case 4
                    CrcLow = ByteTemp
                    State += 1
                Case 5
                    CrcHigh = ByteTemp

                    ' Frame holds address, function, count and data, the bytes the sender covered
                    ' with its CRC.
                    Dim crc() As Byte = CRC16(Frame.ToArray)
                    ' Returns after the CRC check whatever its outcome, leaving any further bytes
                    ' in DataIn unread by this call.
                    State = 0
                    If crc(0) = CrcLow AndAlso crc(1) = CrcHigh Then Return True
                    Return False
            End Select
        Next

        Return False
    End Function

End Class
