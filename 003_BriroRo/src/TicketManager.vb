Imports System.Threading

''' <summary>
''' Tickets of the program's own requests (card tickets and OCPP message ids) and local
''' transaction ids.
''' </summary>
Public Class TicketManager
    ''' <summary>
    ''' Marks tickets made here, so replies to them are not relayed to a central system.
    ''' </summary>
    Private Const TICKET_PREFIX As String = "EM-"
    Private Shared ReadOnly EpochIdTransaction As New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private Shared LastIdTransaction As Integer

    ''' <summary>
    ''' Seeds the transaction ids from the clock, so ids stay unique across restarts.
    ''' </summary>
    Public Shared Sub Init()
        LastIdTransaction = CInt((Date.UtcNow - EpochIdTransaction).TotalSeconds)
    End Sub

    ''' <summary>
    ''' A unique ticket of 35 ASCII characters, within the 36 bytes of a card's ticket field.
    ''' </summary>
    Public Shared Function GetTicket() As String
        Return TICKET_PREFIX & Guid.NewGuid().ToString("N")
    End Function

    Public Shared Function IsGalroRoTicket(TicketId As String) As Boolean
        Return TicketId IsNot Nothing AndAlso TicketId.Length = TICKET_PREFIX.Length + 32 AndAlso TicketId.StartsWith(TICKET_PREFIX, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The next local transaction id: never below the seconds elapsed since 2020, and always
    ''' above the one given before.
    ''' </summary>
    Public Shared Function GetIdTransaction() As Integer
        Dim Now = CInt((Date.UtcNow - EpochIdTransaction).TotalSeconds)
        Dim Last As Integer
        Dim Result As Integer
        Do
            Last = LastIdTransaction
            Result = Math.Max(Last + 1, Now)
        Loop While Interlocked.CompareExchange(LastIdTransaction, Result, Last) <> Last
        Return Result
    End Function
End Class
