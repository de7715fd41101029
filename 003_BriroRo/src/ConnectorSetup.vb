' Describes a connector's fixed configuration: plug number, current limits, connection type and
' per-phase flags. It derives an identifier from the box and plug, and detects Schuko sockets from
' their current limits.
Imports System.ComponentModel.DataAnnotations

Public Class ConnectorSetup
    Public Const SCHUKO_CURRENT As Integer = 10

    Public Enum PLUG_ID As Byte
        TOMA1 = 1
        TOMA2 = 2
    End Enum

    Public Property BoxId As String
    Public Property ConnectorId As PLUG_ID
    Public Property Name As String
    <Display(Name:="Max Current (A)")>
    Public Property MaxCurrentSetPoint As Integer
    <Display(Name:="Min Current (A)")>
    Public Property MinCurrentSetPoint As Integer

    Public Property MaxBoxCurrent As Integer

    Public Property Connection As IInstallation.CONNECTIONS
    ''' <summary>
    ''' The three flags are phases by index 0, 1 and 2. Connector fills them from Connection.
    ''' </summary>
    Public Property ConnectedPhases As List(Of Boolean) = New List(Of Boolean) From {False,
                                                                                     False,
                                                                                     False}
    Public Property Toroidal As Boolean

    Public ReadOnly Property Id As Object
        Get
            ' This gives, for example, "box/TOMA1" for plug 1.
            Return $"{BoxId}/{ConnectorId.ToString()}"
        End Get
    End Property

    Public ReadOnly Property IsSchuko As Boolean
        Get
            ' True only when both the minimum and maximum setpoints equal 10 A.
            Return MinCurrentSetPoint = ConnectorSetup.SCHUKO_CURRENT And MaxCurrentSetPoint = SCHUKO_CURRENT
        End Get
    End Property
End Class
