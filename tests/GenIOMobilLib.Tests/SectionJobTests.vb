Imports System.IO
Imports GenIOMobilLib
Imports Xunit

''' <summary>Section information, download and upload through the stand-in board's section service.</summary>
Public Class SectionJobTests

    Private Shared Function Device(Board As StandInBoard) As GenIODevice
        Dim dev As New GenIODevice
        dev.SetDevice(Board)
        Return dev
    End Function

    <Fact>
    Public Sub UploadedFileComesBackThroughInfoAndDownload()
        Dim board = NewBoard()
        board.AddSection(1, 65536, 256, True)
        Dim data = Enumerable.Range(0, 1000).Select(Function(i) CByte((i * 31) And &HFF)).ToArray()
        Dim source = Path.GetTempFileName(), copy = Path.GetTempFileName()
        File.WriteAllBytes(source, data)

        ' One device for the three jobs, as a caller keeps it open.
        Dim dev = Device(board)
        Dim up As New SectionUploadProcess(dev, source, data.Length, 1)
        Assert.True(RunToEnd(up))
        Assert.Equal(SectionUploadProcess.UPLOAD_SECTION_STATES.IDLE, up.State)

        Dim info As New SectionInfoProcess(dev, 1)
        Assert.True(RunToEnd(info))
        Assert.True(info.Enabled)
        Assert.Equal({65536UI, 256UI, 1000UI, 300UI}, {info.Size, info.PacketSize, info.FilledSize, CUInt(info.BoardId)})
        Assert.Equal(SectionInfoProcess.SECTION_STATE.FILLED, info.SectionState)
        Assert.Equal(SectionInfoProcess.SECTION_ACCESS_MODE.READWRITE, info.Mode)
        ' Its reply handler takes any frame, so it lets go of the device.
        info.ClearDevice()

        Dim down As New SectionDownloadProcess(dev, copy, 1)
        Assert.True(RunToEnd(down))
        Assert.Equal(SectionDownloadProcess.DOWNLOAD_SECTION_STATES.IDLE, down.State)
        Assert.Equal(data, File.ReadAllBytes(copy))
    End Sub

    <Fact>
    Public Sub SectionNotEnabledIsNotDownloaded()
        Dim board = NewBoard()
        board.AddSection(2, 4096, 256, False)
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim down As New SectionDownloadProcess(Device(board), target, 2)
        Assert.True(RunToEnd(down))
        Assert.Equal(SectionDownloadProcess.DOWNLOAD_SECTION_STATES.NOT_ALLOWED, down.State)
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub DownloadEndsWhenTheBoardDoesNotAnswer()
        Dim board = NewBoard()
        board.AddSection(1, 65536, 256, True)
        board.Mute = True
        Dim saved = Globals.DefaultTimeout
        Globals.DefaultTimeout = 100
        Try
            Dim down As New SectionDownloadProcess(Device(board), Path.GetTempFileName(), 1)
            Assert.True(RunToEnd(down), "the download did not end")
            Assert.Equal(SectionDownloadProcess.DOWNLOAD_SECTION_STATES.TIMEOUT, down.State)
        Finally
            Globals.DefaultTimeout = saved
        End Try
    End Sub

    <Fact>
    Public Sub FileLargerThanTheSectionIsNotUploaded()
        Dim board = NewBoard()
        board.AddSection(3, 512, 256, True)
        Dim source = Path.GetTempFileName()
        File.WriteAllBytes(source, New Byte(999) {})
        Dim up As New SectionUploadProcess(Device(board), source, 1000, 3)
        Assert.True(RunToEnd(up), "the upload did not end")
        Assert.Equal(SectionUploadProcess.UPLOAD_SECTION_STATES.NOT_ALLOWED, up.State)
        Assert.DoesNotContain(board.Requests, Function(r) r(0) = &HB5)
    End Sub
End Class
