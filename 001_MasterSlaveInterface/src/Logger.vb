''' <summary>
''' Shared NLog logger, which stays Nothing until SetLogger assigns it.
''' </summary>
Public Class Logger
    Public Shared Property Log As NLog.Logger
    Public Shared Sub SetLogger()
        Log = NLog.LogManager.GetCurrentClassLogger()
    End Sub
End Class
