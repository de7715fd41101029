Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports GenIOMobilLib
Imports NLog

''' <summary>Opens the stand-in board (stubs/genio_board) as a caller of the library would.</summary>
Friend Module StandIn

    Public Function NewBoard() As StandInBoard
        Globals.Log = LogManager.GetLogger("tests")
        Dim dir = Path.Combine(Path.GetTempPath(), "genio-" & Guid.NewGuid().ToString("N"))
        Globals.SetEnvironment(dir, Nothing)
        Return New StandInBoard(Path.Combine(dir, "sections"))
    End Function

    ''' <summary>Starts polling; Replies gets the code of each reply once the process has read it.</summary>
    Public Function StartStatus(Board As StandInBoard, Mode As StatusProcess.STATUS_MODE, ByRef Dev As GenIODevice, ByRef Replies As BlockingCollection(Of Byte)) As StatusProcess
        Dev = New GenIODevice
        Dev.SetDevice(Board)
        Dev.Connect()
        Dim proc As New StatusProcess(Dev) With {.Mode = Mode}
        Dim q As New BlockingCollection(Of Byte)
        AddHandler Dev.IncommingData, Sub(s, d) q.Add(d(0))
        Replies = q
        proc.Start()
        Return proc
    End Function

    Public Function WaitFor(Replies As BlockingCollection(Of Byte), Code As Byte) As Boolean
        Dim b As Byte
        Dim until = Date.Now.AddSeconds(5)
        While Replies.TryTake(b, 5000) AndAlso Date.Now < until
            If b = Code Then Return True
        End While
        Return False
    End Function

    Public Function Until(Condition As Func(Of Boolean)) As Boolean
        Return SpinWait.SpinUntil(Condition, 5000)
    End Function

    ''' <summary>Starts the process (or stops a status process) and waits for its end.</summary>
    Public Function RunToEnd(Proc As GenIOProcess, Optional StopIt As Boolean = False) As Boolean
        Dim ended As New ManualResetEventSlim
        AddHandler Proc.OnProcessFinished, Sub(s) ended.Set()
        If StopIt Then Proc.Stop() Else Proc.Start()
        Return ended.Wait(5000)
    End Function
End Module
