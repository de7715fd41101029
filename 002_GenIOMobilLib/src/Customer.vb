''' <summary>
''' Picks per-customer constants from the shared read-only ActiveCustomer, which its initializer
''' sets, so both properties resolve through the same enum branch. BTId returns an identifier string
''' and GetMask returns a byte for that customer. The Case Else fallbacks ("NONE", 255) apply only
''' to values outside the three defined members.
''' </summary>
Public Class Customer
    Public Enum CUSTOMER
        DORRERIX
        TELBEZO
        PRINOMEX
    End Enum

    Public Shared ReadOnly ActiveCustomer As CUSTOMER = CUSTOMER.DORRERIX

    Public Shared ReadOnly Property BTId As String
        Get
            Select Case ActiveCustomer
                Case CUSTOMER.DORRERIX
                    Return "DORRERIX109"

                Case CUSTOMER.TELBEZO
                    Return "SL4000"

                Case CUSTOMER.PRINOMEX
                    Return "PLUGDRI"

                Case Else
                    Return "NONE"
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property GetMask As Byte
        Get
            Select Case ActiveCustomer
                Case CUSTOMER.DORRERIX
                    Return 0

                Case CUSTOMER.TELBEZO
                    Return 5

                Case CUSTOMER.PRINOMEX
                    Return 3

                Case Else
                    Return 255
            End Select
        End Get
    End Property
End Class
