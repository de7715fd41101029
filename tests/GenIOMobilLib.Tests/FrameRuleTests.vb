Imports GenIOMobilLib
Imports Xunit

Public Class FrameRuleTests

    <Fact>
    Public Sub ShortFrameOf256BytesRoundTrips()
        ' The short form's one-byte length carries 256 as 0.
        Dim payload = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToList()
        Dim frame = New ProtocolDorrerix().Encode(payload)
        ' Byte 2 holds the length, as in ProtocolTests' frame 2, 250, 2, ...; decoding reads this
        ' 0 back as 256.
        Assert.Equal(0, frame(2))
        Dim rx As New ProtocolDorrerix
        Assert.True(rx.Decode(frame))
        Assert.Equal(payload, rx.Payload)
    End Sub
End Class
