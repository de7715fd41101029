Imports System.IO

Public Class CardDeviceId
    Inherits Card
	
	Overrides ReadOnly Property Type As CARD_TYPES = CARD_TYPES.IDENTIFICATION
    Public Enum DEVICES As Byte
        IO485
    End Enum

    Public Property TicketId As String
    Public Property Device As DEVICES
    Public Property Id As Integer
    Public Property Name As String

    ''' <summary>
    ''' Layout: type, owner, seq, 36-byte ticket, device byte, Id byte, then the name, as DecodeBin
    ''' reads them.
    ''' </summary>
    Public Overrides Function EncodeBin() As List(Of Byte)
        Dim Data As List(Of Byte)
        '----- Before anything, get the octets -----
        Using ms = New MemoryStream

            Dim bw = New BinaryWriter(ms)
            bw.Write(Type)
            bw.Write(Owner)
            bw.Write(Seq)
            bw.Write(Text.Encoding.Default.GetBytes(Me.TicketId.PadRight(ENCODING_TICKET_LEN, Char.MinValue)))
            bw.Write(Device)
            bw.Write(CByte(Id))
            ' The name goes as plain bytes, NUL-padded to 20, with no length prefix.
            bw.Write(Text.Encoding.Default.GetBytes(Name.PadRight(20, Char.MinValue)))
            bw.Close()

            Data = ms.ToArray().ToList()
        End Using
        Return Data

    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Using ms = New MemoryStream(Data.ToArray())
            Dim br = New BinaryReader(ms)
            ' Type, Owner and Seq are skipped here, so Owner keeps its constructor value.
            br.ReadByte() 'Type
            br.ReadByte() 'Owner
            br.ReadByte() 'Seq
            Dim Arr = br.ReadBytes(ENCODING_TICKET_LEN)
            TicketId = System.Text.Encoding.Default.GetString(Arr).Replace(vbNullChar, "")
            Device = br.ReadByte()
            ' One byte, so Id is 0 to 255.
            Id = br.ReadByte()
            ' The header is 3 + 36 + 1 + 1 = 41 bytes. A total over 61 (41 + 20) means a 40-byte
            ' name, otherwise 20.
            If Data.Count > 61 Then
                Dim NameBytes As Byte() = New Byte(39) {}
                ' With short input, Read fills fewer bytes and the rest stay zero.
                br.Read(NameBytes, 0, 40)
                ' NUL padding is kept in Name, unlike TicketId.
                Name = System.Text.Encoding.Default.GetString(NameBytes)
            Else
                Dim NameBytes As Byte() = New Byte(19) {}
                br.Read(NameBytes, 0, 20)
                Name = System.Text.Encoding.Default.GetString(NameBytes)
            End If
            br.Close()
        End Using
        'End using / Dispose
        Return True
    End Function

End Class
