''' <summary>
''' Plain text lines: Encode appends a carriage return, and Decode collects bytes until one. It has
''' no address and no framing bytes, so DummyData is never used.
''' </summary>
Public Class ProtocolText
    Implements IProtocol

    Public Property [Payload] As List(Of Byte) Implements IProtocol.Payload
    Public Property [HasDummyData] As Boolean Implements IProtocol.HasDummyData
    Public Property DummyData As String Implements IProtocol.DummyData

    ''' <summary>
    ''' The line being received; it survives between Decode calls, so a line split over several
    ''' chunks is joined.
    ''' </summary>
    Private Line As New List(Of Byte)

    Public Sub SetAddress(Address As UInt16) Implements IProtocol.SetAddress
    End Sub

    ''' <summary>
    ''' Returns True at the first carriage return, with the line before it (line feeds dropped) in
    ''' Payload. Later bytes in the same chunk are not parsed.
    ''' </summary>
    Public Function Decode(DataIn As List(Of Byte)) As Boolean Implements IProtocol.Decode
        For Each d In DataIn
            If d = 13 Then
                Payload = Line
                Line = New List(Of Byte)
                Return True
            ElseIf d <> 10 Then
                Line.Add(d)
            End If
        Next
        Return False
    End Function

    Public Function Encode(DataIn As List(Of Byte)) As List(Of Byte) Implements IProtocol.Encode
        Dim DataOut As New List(Of Byte)(DataIn)
        DataOut.Add(13)
        Return DataOut
    End Function
End Class
