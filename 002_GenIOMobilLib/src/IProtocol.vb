''' <summary>
''' Contract for encoding outgoing bytes and decoding incoming bytes. Decode reports its result as a
''' Boolean.
''' </summary>
Public Interface IProtocol

    Property Payload As List(Of Byte)
    Sub SetAddress(ByVal Address As UInt16)
    Function Encode(ByVal DataIn As List(Of Byte)) As List(Of Byte)
    Function Decode(ByVal DataIn As List(Of Byte)) As Boolean

    Property HasDummyData As Boolean
    Property DummyData As String

    ''' <summary>
    ''' Protocols a serial channel can be set to; the value goes on the wire as one byte.
    ''' </summary>
    Enum PROTOCOLS As Byte
        DORRERIX
        DORRERIX_EX
        MODBUS
    End Enum

End Interface
