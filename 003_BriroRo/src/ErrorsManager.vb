''' <summary>
''' Keeps the active user errors for each owner key in a shared dictionary, guarded by a single
''' mutex. Add creates an error only when the owner has none with that code, so repeated calls keep
''' the first timestamp; its description is looked up in UserError.Descriptions by code, with any
''' parameters appended on a new line. Clear removes the matching entry. GetAllErrors returns a new
''' flat list of all entries, which still refer to the same UserError objects. GetList creates an
''' owner's list on first use and waits on the mutex again while its caller holds it; this works
''' because a Mutex can be re-entered by its owning thread, and each WaitOne is paired with a
''' ReleaseMutex.
''' </summary>
Public Class ErrorsManager

    Public Shared OwnersErrors As New Dictionary(Of String, List(Of UserError))
    Public Shared MutErrors As New Threading.Mutex

    Public Shared Sub Add(Owner As String, ErrorCode As UserError.ERROR_CODES, Optional Level As UserError.ERROR_LEVELS = UserError.ERROR_LEVELS.ERROR, Optional Parameters As String = Nothing)

        MutErrors.WaitOne()
        Dim ErrorsList As List(Of UserError) = GetList(Owner)
        Dim NewError As UserError

        NewError = ErrorsList.Where(Function(e) e.Code = ErrorCode).FirstOrDefault
        Try

            If NewError Is Nothing Then

                NewError = New UserError With {.Code = ErrorCode, .Level = Level, .Owner = Owner}

                NewError.Description = UserError.Descriptions(ErrorCode)
                If Parameters IsNot Nothing Then

                    NewError.Description += vbNewLine + $"[{Parameters}]"

                End If
                NewError.Timestamp = Date.Now


                ErrorsList.Add(NewError)

            End If
        Catch ex As Exception

        Finally
            MutErrors.ReleaseMutex()
        End Try

    End Sub


    Public Shared Sub Clear(Owner As String, ErrorCode As UserError.ERROR_CODES)

        MutErrors.WaitOne()
        Dim ErrorsList As List(Of UserError) = GetList(Owner)
        Dim NewError As UserError

        NewError = ErrorsList.Where(Function(e) e.Code = ErrorCode).FirstOrDefault
        Try
            If NewError IsNot Nothing Then
                ErrorsList.Remove(NewError)

            End If
        Catch ex As Exception

        Finally
            MutErrors.ReleaseMutex()
        End Try

    End Sub


    Public Shared Function GetAllErrors() As List(Of UserError)
        Dim ErrorsList As New List(Of UserError)
        Dim SubList As List(Of UserError)

        MutErrors.WaitOne()
        Try
            For Each Owner In OwnersErrors.Keys
                SubList = OwnersErrors(Owner)

                For Each e In SubList
                    ErrorsList.Add(e)
                Next

            Next
        Finally
            MutErrors.ReleaseMutex()
        End Try

        Return ErrorsList

    End Function
    Private Shared Function GetList(Owner As String) As List(Of UserError)

        Try
            MutErrors.WaitOne()
            Return OwnersErrors(Owner)

        Catch ex As KeyNotFoundException

            OwnersErrors.Add(Owner, New List(Of UserError))

            Return OwnersErrors(Owner)

        Finally
            MutErrors.ReleaseMutex()

        End Try


    End Function

End Class
