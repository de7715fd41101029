''' <summary>
''' Keeps one shared FIFO queue of GenIOCommand objects, created on the first Instance call, and
''' turns a command into the flat byte list of Command followed by Params.
''' </summary>
Public Class GenIOCommandsManager

    Public Commands As Queue(Of GenIOCommand)

    Private Shared CommMgr As GenIOCommandsManager
    Public Shared Function Instance() As GenIOCommandsManager
        If CommMgr Is Nothing Then
            CommMgr = New GenIOCommandsManager()

        End If
        Return CommMgr
    End Function

    Public Sub Add(Command As GenIOCommand)
        Commands.Enqueue(Command)
    End Sub

    ''' <summary>
    ''' Dequeue throws InvalidOperationException when the queue is empty, so callers must check
    ''' Commands.Count first.
    ''' </summary>
    Public Function [Get]() As GenIOCommand
        Return Commands.Dequeue
    End Function

    Public Sub Clear()
        Commands.Clear()

    End Sub

    Private Sub New()
        Commands = New Queue(Of GenIOCommand)()
    End Sub

    Public Function DoPackage(GenIOCommand As GenIOCommand) As List(Of Byte)
        Dim ret As New List(Of Byte)()
        ret.Add(GenIOCommand.Command)
        For Each param In GenIOCommand.Params
            ret.Add(param)
        Next

        Return ret
    End Function


End Class
