Imports GenIOMobilLib
Imports Xunit

Public Class ProtocolTests

    Private Shared Function Bytes(ParamArray b() As Integer) As List(Of Byte)
        Return b.Select(Function(x) CByte(x)).ToList()
    End Function

    <Fact>
    Public Sub ShortFrameRoundTrip()
        Dim p As New ProtocolDorrerix
        p.SetAddress(250)
        Dim frame = p.Encode(Bytes(&H54, &H25))
        Assert.Equal(Bytes(2, 250, 2, &H54, &H25, &H71, 4), frame)
        ' Text before the frame goes to DummyData.
        Dim rx As New ProtocolDorrerix
        Assert.True(rx.Decode(Bytes(AscW("o"c), AscW("k"c), 13).Concat(frame).ToList()))
        Assert.Equal(Bytes(&H54, &H25), rx.Payload)
        Assert.True(rx.HasDummyData)
        Assert.Equal("ok" & vbCr, rx.DummyData)
    End Sub

    <Fact>
    Public Sub LongFramesAreConsumedOneAtATime()
        Dim payload = Enumerable.Range(0, 300).Select(Function(i) CByte(i And &HFF)).ToList()
        Dim p As New ProtocolDorrerixExtended
        p.SetAddress(&H102)
        Dim frame = p.Encode(payload)
        Assert.Equal(Bytes(1, 1, 2, 1, 44), frame.Take(5).ToList())
        Assert.Equal(305 + 2, frame.Count)

        ' Two frames in one chunk: each Decode returns one, and the loop ends when the chunk is used up.
        Dim data = frame.Concat(p.Encode(Bytes(5, 254, 7))).ToList()
        Dim rx As New ProtocolDorrerixExtended
        Dim got As New List(Of List(Of Byte))
        While rx.Decode(data)
            got.Add(rx.Payload)
            Assert.True(got.Count <= 2)
        End While
        Assert.Equal(2, got.Count)
        Assert.Equal(payload, got(0))
        Assert.Equal(Bytes(5, 254, 7), got(1))
        Assert.Empty(data)
    End Sub

    <Fact>
    Public Sub ChecksumErrorDropsOnlyTheBadFrame()
        Dim ex As New ProtocolDorrerixExtended
        Dim badLong = ex.Encode(Bytes(&H33, 1))
        badLong(badLong.Count - 2) = CByte(badLong(badLong.Count - 2) Xor &HFF)
        Dim rx As New ProtocolDorrerix
        ' A bad long frame, then a good short one: the parser must come back for the good frame.
        Assert.False(rx.Decode(badLong))
        Assert.True(rx.Decode(New ProtocolDorrerix().Encode(Bytes(&H54, &H25))))
        Assert.Equal(Bytes(&H54, &H25), rx.Payload)

        Dim badShort = New ProtocolDorrerix().Encode(Bytes(&H41, 0))
        badShort(5) = CByte(badShort(5) Xor &HFF)
        Assert.False(rx.Decode(badShort))
    End Sub
End Class
