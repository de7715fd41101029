' Acknowledge card encoded as just three bytes: type, owner and sequence. DecodeBin reads nothing
' and returns True, leaving Owner and Seq as they were.
Imports System.IO

Public Class CardAcknowledge
    Inherits Card

	Overrides ReadOnly Property Type As CARD_TYPES = CARD_TYPES.ACKNOWLEDGE

    Public Overrides Function EncodeBin() As List(Of Byte)
        Dim Data As List(Of Byte)
        '----- Before anything, get the octets -----
        Using ms = New MemoryStream

            Dim bw = New BinaryWriter(ms)
            bw.Write(Type)
            bw.Write(Owner)
            bw.Write(Seq)

            Data = ms.ToArray().ToList()
        End Using
        Return Data

    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Return True
    End Function
End Class
