''' <summary>
''' Versions of the program and of the STM interface board firmware.
''' </summary>
Public Class Versions
    Public Shared Property EMVersion As String
    Public Shared Property STMVersion As String

    ''' <summary>
    ''' Takes the text inside VER[...] of an identification card name.
    ''' </summary>
    Public Shared Sub SetSTMVersion(CardName As String)
        Dim Start = CardName.IndexOf("VER[") + 4
        Dim Finish = CardName.IndexOf("]", Start)
        If Start >= 4 AndAlso Finish > Start Then STMVersion = CardName.Substring(Start, Finish - Start)
    End Sub
End Class
