''' <summary>
''' Holds one box's allotted pilot power and its counted charging seconds.
''' </summary>
Public Class UnbalanceablePilotControl

    Public Property BoxId As String
    Public Property ChargingTime As Integer
    Public Property PilotPower As UInteger
    Public Sub New(BoxId As String)
        Me.BoxId = BoxId
    End Sub
End Class
