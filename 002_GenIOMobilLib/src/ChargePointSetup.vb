''' <summary>
''' Plain holder for charge point configuration with no validation. Connection uses a byte-backed
''' enum where MONOPHASIC is 0 and TRIPHASIC is 1.
''' </summary>
Public Class ChargePointSetup
    Public Enum CONNECTION_TYPES As Byte
        MONOPHASIC = 0
        TRIPHASIC = 1
    End Enum

    'data
    Public Property Version As Single
    Public Property Product As String
    Public Property Serial As String
    Public Property Connection As CONNECTION_TYPES
    Public Property CompanyPower As Single
    Public Property MaxPower As Byte
    Public Property Pin As Integer
End Class
