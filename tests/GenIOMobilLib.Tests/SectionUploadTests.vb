Imports System.IO
Imports GenIOMobilLib
Imports NLog
Imports Xunit

Public Class SectionUploadTests

    Public Sub New()
        Globals.Log = LogManager.GetLogger("tests")
    End Sub

    ''' <summary>
    ''' Answers B4 with section 0 enabled, 64 KiB, packets of 256 bytes, and each B5 packet with
    ''' its result byte (1 ok, 0 send again) from Result, keeping the accepted data.
    ''' </summary>
    Private Shared Function SectionBoard(received As MemoryStream, result As Func(Of Integer, Byte?)) As FakeBoard
        Return New FakeBoard(Function(req)
                                 Select Case req(0)
                                     Case &HB4
                                         Return New List(Of Byte) From {&HB4, req(1), 1, 0, 1, 0, 0, 1, 0}
                                     Case &HB5
                                         Dim index = req(2) * 256 + req(3)
                                         Dim r = result(index)
                                         If r Is Nothing Then Return Nothing
                                         If r = 1 Then received.Write(req.ToArray(), 4, req.Count - 4)
                                         Return New List(Of Byte) From {&HB5, req(1), req(2), req(3), r.Value}
                                 End Select
                                 Return Nothing
                             End Function)
    End Function

    Private Shared Function Upload(board As FakeBoard, file As String, ByRef stateAtEnd As SectionUploadProcess.UPLOAD_SECTION_STATES) As Boolean
        Dim dev As New GenIODevice
        dev.SetDevice(board)
        Dim proc As New SectionUploadProcess(dev, file, CInt(New FileInfo(file).Length), 0)
        Dim finished As New TaskCompletionSource(Of SectionUploadProcess.UPLOAD_SECTION_STATES)
        AddHandler proc.OnProcessFinished, Sub(s) finished.TrySetResult(proc.State)
        Assert.True(proc.Start())
        Dim done = finished.Task.Wait(5000)
        If done Then stateAtEnd = finished.Task.Result
        Return done
    End Function

    <Fact>
    Public Sub UploadResendsARejectedPacketAndEnds()
        Dim data = Enumerable.Range(0, 600).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, data)
        Dim received As New MemoryStream
        Dim rejected = False
        ' Packet 1 is refused once, as the board does on a key error.
        Dim board = SectionBoard(received, Function(index)
                                               If index = 1 AndAlso Not rejected Then rejected = True : Return 0
                                               Return 1
                                           End Function)
        Dim state As SectionUploadProcess.UPLOAD_SECTION_STATES
        Assert.True(Upload(board, file, state), "upload did not end")
        Assert.Equal(SectionUploadProcess.UPLOAD_SECTION_STATES.IDLE, state)
        Assert.Equal(data, received.ToArray())
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub LostAckEndsInTimeout()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, New Byte(599) {})
        Dim board = SectionBoard(New MemoryStream, Function(index) If(index = 0, CType(1, Byte?), Nothing))
        Dim saved = Globals.DefaultTimeout
        Globals.DefaultTimeout = 100
        Try
            Dim state As SectionUploadProcess.UPLOAD_SECTION_STATES
            Assert.True(Upload(board, file, state), "upload did not end")
            Assert.Equal(SectionUploadProcess.UPLOAD_SECTION_STATES.TIMEOUT, state)
        Finally
            Globals.DefaultTimeout = saved
            IO.File.Delete(file)
        End Try
    End Sub
End Class
