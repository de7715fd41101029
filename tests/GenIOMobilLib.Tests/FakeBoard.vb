Imports GenIOMobilLib

' The library's jobs run over any IDevice: this stand-in board decodes each frame written to it,
' asks the test for the reply payload and sends it back framed, from another thread, as a serial
' port would.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Class FakeBoard
    Implements IDevice

    Public Event ConnectionError(Sender As Object) Implements IDevice.ConnectionError
    Public Event IncommingData(Data As List(Of Byte)) Implements IDevice.IncommingData

    Private ReadOnly Answer As Func(Of List(Of Byte), List(Of Byte))
    Private Connected As Boolean

    ''' <summary>Answer gets each request payload and returns the reply payload, or Nothing for none.</summary>
    Public Sub New(Answer As Func(Of List(Of Byte), List(Of Byte)))
        Me.Answer = Answer
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IDevice.IsConnected
        Get
            Return Connected
        End Get
    End Property

    Public Function Connect() As Boolean Implements IDevice.Connect
        Connected = True
        Return True
    End Function

    Public Function Close() As Boolean Implements IDevice.Close
        Connected = False
        Return True
    End Function

    Public Function Write(Data As String) As Boolean Implements IDevice.Write
        Return Write(Text.Encoding.ASCII.GetBytes(Data))
    End Function

    Public Function Write(Bytes() As Byte) As Boolean Implements IDevice.Write
        Dim p As New ProtocolDorrerixExtended
        If Not p.Decode(Bytes.ToList()) Then Return False
        Dim reply = Answer(p.Payload)
        If reply IsNot Nothing Then
            ' Replies use the frame form of the request.
            Dim frame = If(Bytes(0) = 1, New ProtocolDorrerixExtended().Encode(reply), New ProtocolDorrerix().Encode(reply))
            Task.Run(Sub() RaiseEvent IncommingData(frame))
        End If
        Return True
    End Function
End Class
