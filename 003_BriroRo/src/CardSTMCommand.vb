''' <summary>
''' Command frame: type, owner, seq, action byte, 36-byte ticket, little-endian UInt16 payload
''' length, then the payload. DecodeBin reads owner and seq as one byte each, so the header is 42
''' bytes. A 5-byte payload gives 47.
''' </summary>
Public Class CardSTMCommand
    Inherits Card
    Implements IComparable

#Region "Enumerators"

    Public Enum ACTIONS As Byte
        RESET = 1
        STOP_MONITOR = 2
        START_MONITOR = 3
        UPLOAD_STM_FIRM = 4
        TEST_UARTS = 5

        SET_DATE_TIME = 6
    End Enum

#End Region

    Public Overrides ReadOnly Property Type As Card.CARD_TYPES
        Get
            Return Card.CARD_TYPES.STM_COMMAND
        End Get
    End Property

    Public Property Action As CardSTMCommand.ACTIONS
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
            bw.Write(Action)
            ' PadRight counts characters, not bytes, and never truncates. Encoding.Default is
            ' UTF-8 on .NET Core, while decode always reads exactly 36 bytes. The ticket must
            ' encode to at most 36 bytes or the length and payload shift.
            bw.Write(System.Text.Encoding.Default.GetBytes(TicketId.PadRight(ENCODING_TICKET_LEN, Chr(0))))
            ' CUShort throws above 65535, which caps the payload. A null Payload or TicketId
            ' throws before anything is returned.
            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray)

            ' Close flushes the writer, and MemoryStream.ToArray still works on the closed stream.
            bw.Close()
            Return tmp_stream.ToArray.ToList
        End Using
    End Function
#Disable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
#Enable Warning BC42105 ' Funzione non esiste un valore di ritorno in tutti i percorsi del codice
        Using tmp_stream As New IO.MemoryStream(Data.ToArray)
            Dim br As New IO.BinaryReader(tmp_stream)

            ' The type byte is skipped unchecked, and Action is not restored from the frame.
            br.ReadByte()
            Me.Owner = br.ReadByte
            br.ReadByte() 'skip seq
            br.ReadByte() 'Skip action, not used form server counter part

            Dim bytes_ticket As Byte() = br.ReadBytes(ENCODING_TICKET_LEN)

            ' Removing every NUL strips the padding, and also any NUL inside the ticket.
            Me.TicketId = System.Text.Encoding.Default.GetString(bytes_ticket).Replace(Chr(0), "")

            Dim payload_length As UInt16 = br.ReadUInt16
            ' ReadBytes returns fewer bytes without error if the frame is short.
            Me.Payload = br.ReadBytes(payload_length).ToList

            br.Close()

        End Using

        Return True
    End Function

    ''' <summary>
    '''  For send/ack queue entry
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

        ' A match (0) needs the same owner and both payloads holding the same bytes in order. Seq,
        ' action and ticket take no part. Every other case, including an exception, ends in 1.
        Dim other_card As CardSTMCommand = obj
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
