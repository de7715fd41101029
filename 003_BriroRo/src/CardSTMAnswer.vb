''' <summary>
''' Converts an answer card to and from bytes: type, Owner, Seq, Action, a NUL-padded ticket of
''' ENCODING_TICKET_LEN bytes, a timeout flag, a UInt16 payload length, then the payload. DecodeBin
''' reads fields in EncodeBin's order, so both must change together. It skips the type and seq
''' bytes, leaving Seq unset, and fills PayloadText from the payload with the default encoding.
''' </summary>
Public Class CardSTMAnswer
    Inherits Card

#Region "Enumerators"
    Public Enum ACTIONS As Byte
        RESET = 1
        STOP_MONITOR = 2
        START_MONITOR = 3
        UPLOAD_STM_FIRM = 4
        TEST_UARTS = 5
        SET_DATE_TIME = 6
    End Enum

    ''' <summary>
    ''' Members without a value follow on from NOT_TESTED, so OK is 1 and FAILED is 2.
    ''' </summary>
    Public Enum TEST_RESULT As Integer
        NOT_TESTED = 0

        OK
        FAILED
    End Enum


#End Region
    Public Overrides ReadOnly Property Type As Card.CARD_TYPES
        Get
            Return Card.CARD_TYPES.STM_ANSWER
        End Get
    End Property

    Public Property TicketId As String
    Public Property Action As CardSTMAnswer.ACTIONS
    Public Property IsTimeout As Boolean
    Public Property Payload As List(Of Byte)
    Public Property PayloadText As String

    Public Overrides Function EncodeBin() As List(Of Byte)
        Using tmp_stream As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(tmp_stream)

            bw.Write(CByte(Type))
            bw.Write(Owner)
            bw.Write(Seq)
            bw.Write(Action)
            ' PadRight only lengthens, so this field is ENCODING_TICKET_LEN bytes wide only when
            ' TicketId is no longer than that.
            bw.Write(System.Text.Encoding.Default.GetBytes(TicketId.PadRight(ENCODING_TICKET_LEN, Chr(0))))
            If Me.IsTimeout Then
                bw.Write(CByte(1))
            Else
                bw.Write(CByte(0))
            End If

            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray)

            bw.Close()
            ' MemoryStream.ToArray still works after Close, so the written bytes can be returned
            ' here.
            Return tmp_stream.ToArray.ToList
        End Using
    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Using tmp_stream As New IO.MemoryStream(Data.ToArray)
            Dim br As New IO.BinaryReader(tmp_stream)

            br.ReadByte()
            Me.Owner = br.ReadByte
            br.ReadByte() 'skip seq
            Me.Action = br.ReadByte

            Dim bytes_ticket As Byte() = br.ReadBytes(ENCODING_TICKET_LEN)

            ' Removing every NUL strips the padding, e.g. "T1" padded to 8 bytes decodes back to
            ' "T1".
            Me.TicketId = System.Text.Encoding.Default.GetString(bytes_ticket).Replace(Chr(0), "")

            Me.IsTimeout = IIf(br.ReadByte() = &H1, True, False)

            Dim payload_length As UInt16 = br.ReadUInt16
            Me.Payload = br.ReadBytes(payload_length).ToList
            Me.PayloadText = System.Text.Encoding.Default.GetString(Me.Payload.ToArray)

            br.Close()
        End Using
        Return True
    End Function

End Class
