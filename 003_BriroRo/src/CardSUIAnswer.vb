''' <summary>
''' Converts a SUI answer card to and from bytes: type, Owner, Seq, a NUL-padded ticket of
''' ENCODING_TICKET_LEN bytes, a timeout flag, a UInt16 payload length, then the payload. DecodeBin
''' reads in EncodeBin's order, skipping type and seq, so Seq is not restored, and decodes the
''' payload into PayloadText with the default encoding.
''' </summary>
Public Class CardSUIAnswer
    Inherits Card

    Public Overrides ReadOnly Property Type As Card.CARD_TYPES
        Get
            Return Card.CARD_TYPES.SUI_ANSWER
        End Get
    End Property

    Public Property TicketId As String
    Public Property IsTimeout As Boolean
    Public Property Payload As List(Of Byte)
    Public Property PayloadText As String

    Public Overrides Function EncodeBin() As List(Of Byte)
        Using tmp_stream As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(tmp_stream)

            bw.Write(CByte(Type))
            bw.Write(Owner)
            bw.Write(Seq)
            bw.Write(System.Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Chr(0))))
            If Me.IsTimeout Then
                bw.Write(CByte(1))
            Else
                bw.Write(CByte(0))
            End If

            ' CUShort throws OverflowException when the payload holds more than 65535 bytes.
            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray)

            bw.Close()
            Return tmp_stream.ToArray.ToList
        End Using
    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Using tmp_stream As New IO.MemoryStream(Data.ToArray)
            Dim br As New IO.BinaryReader(tmp_stream)

            br.ReadByte()
            Me.Owner = br.ReadByte
            br.ReadByte() 'skip seq

            Dim bytes_ticket As Byte() = br.ReadBytes(ENCODING_TICKET_LEN)

            Me.TicketId = System.Text.Encoding.Default.GetString(bytes_ticket).Replace(Chr(0), "")

            ' Only a flag byte of 1 gives True; any other value reads as False.
            Me.IsTimeout = IIf(br.ReadByte() = &H1, True, False)

            Dim payload_length As UInt16 = br.ReadUInt16
            Me.Payload = br.ReadBytes(payload_length).ToList
            Me.PayloadText = System.Text.Encoding.Default.GetString(Me.Payload.ToArray)

            br.Close()
        End Using
        ' Reaching here always gives True; input too short for a fixed field makes ReadByte or
        ' ReadUInt16 throw EndOfStreamException instead.
        Return True
    End Function
End Class
