''' <summary>
''' The long frame form: start byte 1, two-byte address and length (most significant first),
''' masked payload, XOR checksum, end byte 4. It carries payloads longer than the 256 bytes of the
''' short form. Decoding is the same as ProtocolDorrerix, which accepts both forms.
''' </summary>
Public Class ProtocolDorrerixExtended
    Inherits ProtocolDorrerix
    Implements IProtocol

    ''' <summary>
    ''' Removes from DataIn every byte it parses, up to and including the end byte of the first
    ''' complete frame. Called again with the same list it returns the next frame, and False once
    ''' the list is used up, so a caller can loop While Decode(data).
    ''' </summary>
    Public Shadows Function Decode(DataIn As List(Of Byte)) As Boolean Implements IProtocol.Decode
        Do While DataIn.Count > 0
            Dim d As Byte = DataIn(0)
            DataIn.RemoveAt(0)
            If MyBase.Decode(New List(Of Byte) From {d}) Then Return True
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Masks and checksums the payload as the short form does. CUShort throws OverflowException
    ''' for a payload above 65535 bytes.
    ''' </summary>
    Public Shadows Function Encode(DataIn As List(Of Byte)) As List(Of Byte) Implements IProtocol.Encode

        Dim DataOut As New List(Of Byte)
        Dim Len As UInt16 = CUShort(DataIn.Count)

        DataOut.Add(1)
        DataOut.Add(CByte(OutAddress >> 8))
        DataOut.Add(CByte(OutAddress And &HFFUS))
        DataOut.Add(CByte(Len >> 8))
        DataOut.Add(CByte(Len And &HFFUS))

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
