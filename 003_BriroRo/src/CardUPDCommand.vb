''' <summary>
''' Frame: type, owner, seq, CPId, Channel, 36-byte ticket, UInt16 length, payload. That is 43
''' header bytes with one-byte owner and seq, so an empty payload gives a 43-byte frame.
''' </summary>
Public Class CardUPDCommand
    Inherits Card
    Implements IComparable

    Public Overrides ReadOnly Property Type As Card.CARD_TYPES
        Get
            Return Card.CARD_TYPES.UPD_COMMAND
        End Get
    End Property

    Public Property CPId As Byte
    Public Property Channel As Byte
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
            bw.Write(Channel)
            ' The ticket must encode to at most 36 bytes. A longer one is written whole, and
            ' decode would then read its tail as the length.
            bw.Write(System.Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Chr(0))))
            ' A Payload.Count above 65535 throws in CUShort, and a null Payload throws here.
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
            ' CPId and Channel are both skipped, so a decoded card keeps whatever values it held
            ' before.
            br.ReadByte()
            br.ReadByte()

            Dim bytes_ticket As Byte() = br.ReadBytes(ENCODING_TICKET_LEN)

            Me.TicketId = System.Text.Encoding.Default.GetString(bytes_ticket).Replace(Chr(0), "")

            Dim payload_length As UInt16 = br.ReadUInt16
            ' The length is little-endian. A short frame yields a shorter payload without error.
            Me.Payload = br.ReadBytes(payload_length).ToList

            br.Close()

        End Using

        Return True
    End Function

#Disable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
#Enable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice

        ' A match (0) depends on owner and payload bytes only; CPId, Channel, seq and ticket are
        ' ignored. Any other outcome, including an exception, is 1.
        Dim other_card As CardUPDCommand = obj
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
