''' <summary>
''' Frames outgoing data and parses incoming bytes for a serial link that masks payloads with a
''' rotating XOR key seeded by Customer.GetMask. Encode builds a standard frame: start byte 2, one
''' address byte, one length byte, the masked payload, an XOR checksum and end byte 4. Decode is a
''' byte-at-a-time state machine whose State field persists between calls, so a frame may arrive
''' split across several lists. Decode also accepts an extended frame opened by byte 1, with a
''' two-byte big-endian address and length. Once a frame checks out, UnmaskData replaces Payload
''' with the plain bytes.
''' </summary>
Public Class ProtocolDorrerix
    Implements IProtocol


    Public Property [Payload] As List(Of Byte) Implements IProtocol.Payload
    Public Property [HasDummyData] As Boolean Implements IProtocol.HasDummyData
    ''' <summary>
    ''' Position in the frame being parsed: 0 waits for a start byte, 1 to 5 walk a standard frame
    ''' and 10 to 16 an extended one; the value survives between Decode calls.
    ''' </summary>
    Private State As Integer = 0


    ''' <summary>
    ''' Address written into outgoing frames; Encode converts it with CByte, so it must not exceed
    ''' 255.
    ''' </summary>
    Protected OutAddress As UInt16 = 1
    Private InAddress As UInt16
    Private InLen As UInt16
    Private InCrc As Byte

    Public Property DummyData As String Implements IProtocol.DummyData

    Public Sub SetAddress(Address As UInt16) Implements IProtocol.SetAddress
        OutAddress = Address
    End Sub
    ''' <summary>
    ''' Feeds each byte through the state machine and returns True as soon as a frame ends with a
    ''' matching checksum and end byte. That Return leaves the loop, so bytes after the terminator
    ''' in the same list are not examined. A checksum mismatch resets to state 0 and returns False.
    ''' Running out of bytes mid-frame also returns False but keeps the state for the next call.
    ''' </summary>
    Public Function Decode(DataIn As List(Of Byte)) As Boolean Implements IProtocol.Decode
        Try
            For Each d In DataIn

                Select Case State

                    Case 0
                        If d = 2 Then
                            State += 1
                        ElseIf d = 1 Then
                            State = 10  'Extended protocol
                        Else
                            ' Bytes outside any frame collect as text, and a carriage return (13)
                            ' flags that a line of it is ready.
                            Me.DummyData &= ChrW(d)

                            If d = 13 Then
                                Me.HasDummyData = True
                            End If

                        End If
                        Exit Select

                    Case 1
                        InAddress = d
                        State += 1
                        Exit Select
                    Case 2
                        InLen = d
                        State += 1
                        Payload = New List(Of Byte)
                        ' The checksum starts from the mask seed, the same seed Encode uses for
                        ' its CRC.
                        InCrc = Customer.GetMask
                        ' A zero length stands for 256, as Encode sends it.
                        If InLen = 0 Then
                            InLen = 256
                        End If
                        Exit Select
                    Case 3
                        ' The checksum is taken over the bytes as received, still masked, which is
                        ' how Encode computes it.
                        InCrc = InCrc Xor d
                        Payload.Add(d)
                        InLen -= 1US
                        If InLen = 0 Then
                            State += 1
                        End If
                        Exit Select
                    Case 4
                        If (InCrc = d) Then
                            State += 1
                        Else
                            State = 0
                            Return False
                        End If
                        Exit Select
                    Case 5
                        ' Bytes other than the end marker are ignored, and the parser keeps
                        ' waiting in this state.
                        If (d = 4) Then
                            UnmaskData()
                            State = 0
                            Return True
                        End If
                        Exit Select

                    Case 10
                        ' Extended address and length are big-endian: the bytes &H01, &H2C give
                        ' 300.
                        InAddress = (d And &HFFUS) << 8
                        State += 1
                        Exit Select

                    Case 11
                        InAddress = InAddress Or (d And &HFFUS)
                        State += 1
                        Exit Select

                    Case 12
                        InLen = (d And &HFFUS) << 8
                        State += 1
                        Exit Select

                    Case 13
                        InLen = InLen Or (d And &HFFUS)
                        State += 1
                        Payload = New List(Of Byte)
                        InCrc = Customer.GetMask

                        ' An extended length of zero means no payload, so the parser skips
                        ' straight to the checksum state.
                        If InLen = 0 Then
                            State += 1

                        End If
                        Exit Select

                    Case 14
                        InCrc = InCrc Xor d
                        Payload.Add(d)
                        InLen -= 1US
                        If InLen = 0 Then
                            State += 1
                        End If
                        Exit Select

                    Case 15
                        If (InCrc = d) Then
                            State += 1
                        Else
                            State = 0
                            Return False
                        End If
                        Exit Select

                    Case 16
                        If (d = 4) Then
                            'Trasforma i dati
                            UnmaskData()

                            State = 0
                            Return True
                        End If
                        Exit Select
                End Select
            Next

        Catch e As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reverses the masking from Encode by XORing each byte with the same key sequence. The key
    ''' shifts left once per byte, and once a set top bit has been shifted out it ORs in a 1 from
    ''' then on. With a seed of &amp;H81 the keys run &amp;H81, &amp;H03, &amp;H07, &amp;H0F.
    ''' </summary>
    Public Sub UnmaskData()

        Dim ToMask As Byte = Customer.GetMask
        Dim OutCarry As Byte = 0
        Dim tmpNew As New List(Of Byte)

        For Each d In Payload
            tmpNew.Add(d Xor ToMask)
            If (ToMask And &H80) = &H80 Then
                OutCarry = 1
            End If

            ToMask <<= 1
            ToMask = ToMask Or OutCarry
        Next
        Payload = tmpNew

    End Sub


    ''' <summary>
    ''' Builds one standard frame. A 256-byte payload is sent with length 0, which Decode reads back
    ''' as 256. The checksum starts from the mask seed and XORs in each masked byte, so it covers
    ''' what goes on the wire.
    ''' </summary>
    Public Function Encode(DataIn As List(Of Byte)) As List(Of Byte) Implements IProtocol.Encode

        Dim DataOut As New List(Of Byte)

        DataOut.Add(2)
        DataOut.Add(CByte(OutAddress))

        If DataIn.Count = 256 Then
            DataOut.Add(0)
        Else
            DataOut.Add(CByte(DataIn.Count))
        End If

        Dim CRC As Byte = Customer.GetMask
        Dim ToMask As Byte = Customer.GetMask
        Dim OutCarry As Byte = 0

        For Each d In DataIn
            Dim tmp As Byte = (d Xor ToMask)

            If (ToMask And &H80) = &H80 Then
                OutCarry = 1
            End If

            ToMask <<= 1
            ToMask = ToMask Or OutCarry

            CRC = CRC Xor tmp
            DataOut.Add(tmp)

        Next

        DataOut.Add(CRC)
        DataOut.Add(4)

        Return DataOut
    End Function
End Class
