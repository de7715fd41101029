''' <summary>
''' Abstract base for binary cards: each subclass writes its fields in EncodeBin and reads them back
''' in DecodeBin, starting from type, owner and sequence bytes, and Owner begins as GALRORO_OWNER.
''' </summary>
Public MustInherit Class Card
    ''' <summary>
    ''' Width, in characters and in bytes, of the NUL-padded ticket field.
    ''' </summary>
    Public Const ENCODING_TICKET_LEN As Integer = 36
    Public Const GALRORO_OWNER As Byte = 254
    Public Enum CARD_TYPES As Byte
        NONE = 0
        IDENTIFICATION = 1
		PROFILE = 2
        COMMAND = 3
		ANSWER = 4
		ACKNOWLEDGE = 5
		SUI_COMMAND = 6
		SUI_ANSWER = 7
		UPD_COMMAND = 8
		UPD_ANSWER = 9
		STM_COMMAND = 10
		STM_ANSWER = 11
    End Enum

    ''' <summary>
    ''' Owner stays GALRORO_OWNER unless a decode overwrites it.
    ''' </summary>
    Protected Sub New()
        Owner = GALRORO_OWNER
    End Sub

    Public MustOverride Function EncodeBin() As List(Of Byte)
    Public MustOverride Function DecodeBin(Data As List(Of Byte)) As Boolean

	Overridable ReadOnly Property Type As CARD_TYPES = CARD_TYPES.NONE
    Public Property Owner As Byte
    Public Property Seq As Byte
End Class
