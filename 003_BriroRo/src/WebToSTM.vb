' Subscribes to cards addressed to the GALRORO_OWNER id and sends commands to the STM controller
' through the serial-server card manager. ProcessCard accepts every card and completes with True.
' SetDateAndTime builds a SET_DATE_TIME command, sends it, then sets the Linux system clock to the
' same value.
Imports System.Threading.Tasks

Public Class WebToSTM
  Implements ICardSubscriptor

  Public ReadOnly Property Id As Byte Implements ICardSubscriptor.Id
    Get
      Return Card.GALRORO_OWNER
    End Get
  End Property

  Public Function GenerateProfileCard() As CardProfile Implements ICardSubscriptor.GenerateProfileCard
    Throw New NotImplementedException()
  End Function

  ''' <summary>
  ''' Returns an already completed True whatever the card type or action.
  ''' </summary>
  Public Function ProcessCard(Card As Card) As Task(Of Boolean) Implements ICardSubscriptor.ProcessCard
    Select Case Card.Type
      Case Card.CARD_TYPES.STM_ANSWER
        Select Case CType(Card, CardSTMAnswer).Action
          Case CardSTMAnswer.ACTIONS.RESET
          Case CardSTMAnswer.ACTIONS.STOP_MONITOR
          Case CardSTMAnswer.ACTIONS.START_MONITOR
          Case CardSTMAnswer.ACTIONS.UPLOAD_STM_FIRM
          Case CardSTMAnswer.ACTIONS.TEST_UARTS
          Case CardSTMAnswer.ACTIONS.SET_DATE_TIME
        End Select
    End Select
    Return Task.FromResult(True)
  End Function

  Public Function SendCard(Card As Card) As Boolean Implements ICardSubscriptor.SendCard
    Dim _Manager = CardsManager.GetManager(CHANNELS.SERIAL_SERVER)
    Return _Manager.SendCard(Card)
  End Function

  Public Sub SetDateAndTime(Year As UInt16, Month As UInt16, Day As UInt16, Hour As UInt16, Minute As UInt16, Second As UInt16)
    ' Each command takes a fresh ticket from TicketManager.
    Dim STMCommand As New CardSTMCommand With {
      .Owner = Card.GALRORO_OWNER,
      .TicketId = TicketManager.GetTicket(),
      .Action = CardSTMCommand.ACTIONS.SET_DATE_TIME,
      .Payload = New List(Of Byte)
    }
    ' Six UInt16 fields, year first, two bytes each in the machine's byte order, for a 12-byte
    ' payload.
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Year))
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Month))
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Day))
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Hour))
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Minute))
    STMCommand.Payload.AddRange(BitConverter.GetBytes(Second))
    SendCard(STMCommand)
    If Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Linux) Then
      ' Builds a 14-digit string: the year padded to four digits, then each other field padded to
      ' two, so month 3 becomes "03".
      LinuxManager.UpdateTime($"{Year:D4}{Month:D2}{Day:D2}{Hour:D2}{Minute:D2}{Second:D2}")
    End If
    ' Set on every platform, even where the system clock was not changed.
    LinuxManager.DateTimeIsValid = True
  End Sub

End Class
