''' <summary>
''' A device or console that receives the cards addressed to its Id (the card owner) through
''' CardsManager, and sends cards through it.
''' </summary>
Public Interface ICardSubscriptor
    ReadOnly Property Id As Byte
    Function GenerateProfileCard() As CardProfile
    Function ProcessCard(Card As Card) As Task(Of Boolean)
    Function SendCard(Card As Card) As Boolean
End Interface
