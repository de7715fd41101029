''' <summary>
''' Frame: type, owner, seq, CPId, 36-byte ticket, UInt16 payload length, payload. The header is the
''' same 42 bytes as the STM command.
''' </summary>
Public Class CardSUICommand
    Inherits Card
    Implements IComparable

    Public Overrides ReadOnly Property Type As Card.CARD_TYPES
        Get
            Return Card.CARD_TYPES.SUI_COMMAND
        End Get
    End Property
    Public Property CPId As Byte
    Public Property TicketId As String
    Public Property Payload As List(Of Byte)

#Disable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
    Public Overrides Function EncodeBin() As List(Of Byte)
#Enable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
        Using tmp_stream As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(tmp_stream)

            bw.Write(CByte(Type))
            bw.Write(Owner)
            bw.Write(Seq)
            bw.Write(CPId)
            ' The ticket must encode to at most 36 bytes. PadRight neither truncates nor counts
            ' bytes, while decode reads exactly 36.
            bw.Write(System.Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Chr(0))))
            ' A payload over 65535 bytes makes CUShort throw.
            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray)

            bw.Close()
            Return tmp_stream.ToArray.ToList
        End Using
    End Function
#Disable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
#Enable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
        Using tmp_stream As New IO.MemoryStream(Data.ToArray)
            Dim br As New IO.BinaryReader(tmp_stream)

            br.ReadByte()
            Me.Owner = br.ReadByte
            br.ReadByte() 'skip seq
            ' CPId is skipped, so it keeps whatever value it held before decoding.
            br.ReadByte()

            Dim bytes_ticket As Byte() = br.ReadBytes(ENCODING_TICKET_LEN)

            Me.TicketId = System.Text.Encoding.Default.GetString(bytes_ticket).Replace(Chr(0), "")

            ' ReadUInt16 throws on a short frame, while ReadBytes just returns what is left.
            Dim payload_length As UInt16 = br.ReadUInt16
            Me.Payload = br.ReadBytes(payload_length).ToList

            br.Close()

        End Using

        Return True
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

        ' A match (0) depends on owner and payload bytes only; CPId, seq and ticket take no part. A
        ' mismatch, a null payload or an exception all give 1.
        Dim other_card As CardSUICommand = obj
        If Me.Owner = other_card.Owner AndAlso Not (Me.Payload Is Nothing) AndAlso Not (other_card.Payload Is Nothing) Then

            Try
                If Me.Payload.Count = other_card.Payload.Count Then
                    For t As Integer = 0 To Me.Payload.Count - 1
                        If Me.Payload(t) <> other_card.Payload(t) Then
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
