''' <summary>
''' Frames outgoing payloads and parses incoming byte streams for a link with start and end markers
''' and an XOR checksum. Encode always writes the short form: 2, one address byte, one length byte,
''' the payload, the XOR of the payload bytes, then 4. Decode is a byte-driven state machine whose
''' State survives between calls, so a frame may arrive split over several chunks. It also accepts a
''' long form that starts with 1 and carries a 16-bit big-endian address and length. Bytes seen
''' outside any frame are collected as characters in DummyData with HasDummyData set, and a decoded
''' frame's bytes land in Payload.
''' </summary>
Public Class ProtocolDorrerix
    Implements IProtocol
    ''' <summary>
    ''' Decoder position: 0 waits for a start byte, 1 to 5 walk the short form and 10 to 16 the long
    ''' form. It returns to 0 after an end byte 4 or a checksum mismatch.
    ''' </summary>
    Private State As Integer = 0
    ''' <summary>
    ''' Address written by Encode and replaced by SetAddress; Encode sends it through CByte as one
    ''' byte, so values must fit 0 to 255.
    ''' </summary>
    Private OutAddress As UShort = 1

    Private _Payload As List(Of Byte)
    Public Property Payload As List(Of Byte) Implements IProtocol.Payload
        Get
            Return _Payload
        End Get
        Set(value As List(Of Byte))
            _Payload = value
        End Set
    End Property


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

    'Protocol variables
    Private InAddress As UShort
    ''' <summary>
    ''' Payload bytes still expected; counts down to 0 in the payload states.
    ''' </summary>
    Private InLen As UShort
    ''' <summary>
    ''' Running XOR of the payload bytes received so far, compared with the checksum byte.
    ''' </summary>
    Private InCrc As Byte
    Public Sub New()
    End Sub
    Public Sub SetAddress(Address As UShort) Implements IProtocol.SetAddress
        OutAddress = Address
    End Sub

    ''' <summary>
    ''' Returns True only when a whole frame, checksum and end byte 4 included, finishes inside this
    ''' call. It then returns at once, so bytes after that end byte in DataIn are not examined by
    ''' this call. A short-form checksum mismatch also returns False immediately.
    ''' </summary>
    Public Function Decode(DataIn As List(Of Byte)) As Boolean Implements IProtocol.Decode
        For Each ByteTemp In DataIn
            Select Case State
                Case 0 'wait for start
                    If ByteTemp = 2 Then
                        State += 1
                    ElseIf ByteTemp = 1 Then
                        State = 10
                    Else
                        ' ChrW turns each stray byte into the character with that code, e.g. 65
                        ' becomes "A".
                        DummyData &= ChrW(ByteTemp)
                        HasDummyData = True
                    End If
                Case 1 'Address
                    InAddress = ByteTemp
                    State += 1
                Case 2 'LEN
                    InLen = ByteTemp
                    State += 1
                    Payload = New List(Of Byte)
                    InCrc = 0
                    ' A length of 0 stands for 256, as Encode sends it.
                    If InLen = 0 Then InLen = 256
                Case 3 'payload
                    InCrc = InCrc Xor ByteTemp
                    Payload.Add(ByteTemp)
                    InLen -= 1
                    If InLen = 0 Then
                        State += 1
                    End If
                Case 4 'CRC
                    If InCrc = ByteTemp Then
                        State += 1
                    Else
                        State = 0
                        Return False
                    End If
                Case 5 'end
                    ' Any byte other than 4 is skipped, and the decoder keeps waiting here for the
                    ' end marker.
                    If ByteTemp = 4 Then
                        State = 0
                        Return True
                    End If

                Case 10 'Address upper
                    InAddress = ByteTemp
                    ' High byte first: bytes 0x01 then 0x02 give address 0x0102 = 258.
                    InAddress <<= 8
                    State += 1
                Case 11 'Address lower
                    InAddress = InAddress Or ByteTemp
                    State += 1
                Case 12 'length upper
                    InLen = ByteTemp
                    InLen <<= 8
                    State += 1
                Case 13 'length lower
                    InLen = InLen Or ByteTemp
                    State += 1
                    Payload = New List(Of Byte)
                    InCrc = 0
                    ' A long-form length of 0 means there is no payload, so the next byte is
                    ' already the checksum and is compared against 0.
                    If InLen = 0 Then State += 1
                Case 14 'Payload
                    InCrc = InCrc Xor ByteTemp
                    Payload.Add(ByteTemp)
                    InLen -= 1
                    If InLen = 0 Then State += 1
                Case 15 'CRC
                    If InCrc = ByteTemp Then
                        State += 1
                    Else
                        ' Unlike state 4, this mismatch does not return; decoding goes on with the
                        ' next byte in state 0.
                        State = 0
                    End If
                Case 16 ' end
                    If ByteTemp = 4 Then
                        State = 0
                        Return True
                    End If

            End Select
        Next
        Return False
    End Function

    Public Function Encode(DataIn As List(Of Byte)) As List(Of Byte) Implements IProtocol.Encode
        Dim Listout As New List(Of Byte)
        Dim CrcCalc As Byte
        Listout.Add(2)
        Listout.Add(CByte(OutAddress))
        ' A 256-byte payload is sent as length 0, which Decode reads back as 256.
        If DataIn.Count = 256 Then
            Listout.Add(0)
        Else
            Listout.Add(CByte(DataIn.Count))
        End If
        CrcCalc = 0
        For Each ByteTemp In DataIn
            ' The address and length bytes are left out of the checksum. Example: payload 0x01,
            ' 0x03 gives checksum 0x01 Xor 0x03 = 0x02.
            CrcCalc = CrcCalc Xor ByteTemp
            Listout.Add(ByteTemp)
        Next
        Listout.Add(CrcCalc)
        Listout.Add(4)
        Return Listout
    End Function

End Class
