''' <summary>
''' Model for one analog output: a 16-bit value from each status reply, held as an analog input is.
''' </summary>
Public Class AnalogOutput
    Inherits AnalogInput

    Public Sub New(ByVal Index As Integer)
        MyBase.New(Index)
    End Sub
End Class
