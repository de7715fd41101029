' Keeps one device's configuration together with its latest reported status, and pushes each
' status change to the real-time notifier when one is set.
Imports AutoMapper
Imports MasterSlaveInterface
Imports DS = DataStore


Public Class GalroroSlave

    Public Property Setup As DS.Models.Galroros

    Public Property State As New GalroroStatus

    Public Property Parameters As New GalroroParameters


    Public Property InTimeout As Boolean = False

    Public Property LastStateTimeStamp As DateTime

    ''' <summary>
    ''' A full status report is copied field by field onto the existing State object, and receiving
    ''' it clears the no-communication error for the reporting IP.
    ''' </summary>
    Public Async Sub UpdateState(Status As GalroroStatus)
        Mapping.Mapper.Map(Status, State)
        If Not RTNotifier Is Nothing Then
            Await RTNotifier.PublishGalrorosStatus(Me)
        End If
        ErrorsManager.Clear(Status.Ip, UserError.ERROR_CODES.NO_COMMUNICATION_EMSLAVE)
    End Sub

    ''' <summary>
    ''' Changes only the status field; unlike UpdateState it leaves registered errors untouched.
    ''' </summary>
    Public Async Sub SetState(Status As GalroroStatus.SLAVE_STATUS)
        State.Status = Status
        If Not RTNotifier Is Nothing Then
            Await RTNotifier.PublishGalrorosStatus(Me)
        End If
    End Sub

End Class
