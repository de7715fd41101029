' Command card with a ticket id and a length-prefixed payload after the common header, decoded in
' the same field order it is encoded. As IComparable, CompareTo matches commands by owner and
' payload bytes alone.
Imports System.IO

Public Class CardCommand
    Inherits Card
    Implements IComparable
	Overrides ReadOnly Property Type As CARD_TYPES = CARD_TYPES.COMMAND

    Public Property TicketId As String
    Public Property Payload As List(Of Byte)

    Public Overrides Function EncodeBin() As List(Of Byte)
        Dim Data As List(Of Byte)
        '----- Before anything, get the octets -----
        Using ms = New MemoryStream

            Dim bw = New BinaryWriter(ms)
            bw.Write(Type)
            bw.Write(Owner)
            bw.Write(Seq)
            ' TicketId is NUL-padded to 36 characters and encoded with the default code page,
            ' giving the width that DecodeBin reads back.
            bw.Write(Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Char.MinValue)))
            ' Two-byte length prefix, so a payload over 65535 bytes makes CUShort throw
            ' OverflowException.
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
            ' The type byte is dropped and Owner is kept, while the next read drops Seq, so a
            ' decoded card keeps its own Seq.
            br.ReadByte()
            Me.Owner = br.ReadByte()
            br.ReadByte()
            Dim Arr = br.ReadBytes(ENCODING_TICKET_LEN)
            ' Removing NULs undoes the padding, so "T7" followed by 34 NUL bytes becomes "T7".
            TicketId = System.Text.Encoding.Default.GetString(Arr).Replace(vbNullChar, "")

            Dim PayLoadLen As UInt16 = br.ReadUInt16
            Payload = br.ReadBytes(PayLoadLen).ToList()
            br.Close()
        End Using
        'End using / Dispose
        Return True
    End Function
	
	''' <summary>
	''' Returns 0 (equal) only when Owner matches and both payloads are non-null and byte-identical,
	''' otherwise 1. The cast sits outside the Try, so a non-CardCommand argument throws
	''' InvalidCastException.
	''' </summary>
	Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim rhs As CardCommand = CType(obj, CardCommand)
        ' TicketId and Seq play no part in the match.
        If Me.Owner = rhs.Owner AndAlso Me.Payload IsNot Nothing AndAlso rhs.Payload IsNot Nothing Then
            Try

                If Me.Payload.Count = rhs.Payload.Count Then
                    For i As Integer = 0 To Me.Payload.Count - 1
                        If Me.Payload(i) <> rhs.Payload(i) Then
                            Return 1
                        End If
                    Next
                    Return 0
                Else
                    Return 1
                End If
            Catch ex As Exception

            End Try
        End If
        Return 1
    End Function
End Class
