''' <summary>
''' Operating system tasks: the clock, the machine's addresses, the database, the STM firmware,
''' the program's own update and diagnostics.
''' </summary>
Public Class LinuxManager
    Public Enum STM_UPDATE_STATES
        FILE_IS_MISSING
        BAD_ARGUMENTS
        [ERROR]
        SUCCESS
    End Enum

    ''' <summary>False until the clock has been set from the STM board or the web</summary>
    Public Shared DateTimeIsValid As Boolean

    Public Shared Sub UpdateTime(Value As String)
        Throw New NotImplementedException()
    End Sub

    Public Shared Function GetIPAddress() As List(Of Net.IPAddress)
        Throw New NotImplementedException()
    End Function

    Public Shared Sub ApplyDatabase()
        Throw New NotImplementedException()
    End Sub

    Public Shared Function UpdateSTMInSilence() As STM_UPDATE_STATES
        Throw New NotImplementedException()
    End Function

    Public Shared Function GetFTPFirmware() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Shared Function ValidateFirmware() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Shared Sub Reboot()
        Throw New NotImplementedException()
    End Sub

    Public Shared Sub SetFTPFromOCPP(Location As String, RetrieveDate As Date)
        Throw New NotImplementedException()
    End Sub

    Public Shared Function SendDiagnostics(Location As String) As String
        Throw New NotImplementedException()
    End Function
End Class
