' Answer card carrying a ticket id, a timeout flag and a payload after the common header.
' DecodeBin reads the fields back in the order EncodeBin writes them, keeping the owner byte but
' skipping type and sequence.
Imports System.IO

Public Class CardAnswer
    Inherits Card
    Public Overrides ReadOnly Property Type As CARD_TYPES = CARD_TYPES.ANSWER

    Public Property TicketId As String
    Public Property IsTimeout As Boolean
    Public Property Payload As List(Of Byte)

    Public Overrides Function EncodeBin() As List(Of Byte)
        Dim Data As List(Of Byte)
        '----- Before anything, get the octets -----
        Using ms = New MemoryStream

            Dim bw = New BinaryWriter(ms)
            bw.Write(Type)
            bw.Write(Owner)
            bw.Write(Seq)
            ' Padding to 36 characters gives a fixed 36-byte field under a single-byte default
            ' encoding, matching the fixed-size read in DecodeBin.
            bw.Write(Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Char.MinValue)))
            If IsTimeout Then
                bw.Write(CByte(1))
            Else
                bw.Write(CByte(0))
            End If
            ' The payload length goes as a two-byte UShort, so a payload over 65535 bytes makes
            ' CUShort throw OverflowException.
            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray())
            bw.Close()

            Data = ms.ToArray().ToList()
        End Using
        Return Data

    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Using ms = New MemoryStream(Data.ToArray())
            Dim br = New BinaryReader(ms)
            br.ReadByte()
            Me.Owner = br.ReadByte()
            br.ReadByte()
            Dim Arr = br.ReadBytes(ENCODING_TICKET_LEN)
            TicketId = System.Text.Encoding.Default.GetString(Arr).Replace(vbNullChar, "")
            ' Any flag byte other than 1 decodes as False.
            IsTimeout = IIf(br.ReadByte = 1, True, False)
            Dim PayLoadLen As UInt16 = br.ReadUInt16
            Payload = br.ReadBytes(PayLoadLen).ToList()
            br.Close()
        End Using
        'End using / Dispose
        Return True
    End Function
End Class
