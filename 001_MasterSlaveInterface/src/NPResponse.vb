''' <summary>
''' Reply body of the master/slave HTTP endpoints (api/galrorostatus and api/galroroparameters).
''' </summary>
Public Class NPResponse
    Public Property Success As Boolean
    Public Property Message As String
End Class
