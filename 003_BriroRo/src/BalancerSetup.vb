''' <summary>
''' Holds which installation and phase a balancer is tied to, and turns that phase into a connection
''' label. Name reads the installation's setup through InstallationsManager only for PHASE1, so that
''' installation must be reachable there whenever Name is read for PHASE1. PHASE2, PHASE3 and
''' TRIPHASIC map straight to S, T and TRIPHASIC, and any other value falls to MONOPHASIC.
''' </summary>
Public Class BalancerSetup
    Private _InstallationId As Integer
    Private _ConnectedToPhase As IInstallation.PHASES
    Public Property InstallationId As Integer
        Get
            Return _InstallationId
        End Get
        Set(value As Integer)
            _InstallationId = value
        End Set
    End Property
    Public Property ConnectedToPhase As IInstallation.PHASES
        Get
            Return _ConnectedToPhase
        End Get
        Set(value As IInstallation.PHASES)
            _ConnectedToPhase = value
        End Set
    End Property
    ''' <summary>
    ''' Maps the phase to a connection label. PHASE1 reads the connection of the installation in
    ''' InstallationId, and a connection value of 0 gives MONOPHASIC instead of R.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Select Case ConnectedToPhase
                Case IInstallation.PHASES.PHASE1
                    ' The Connection enum is compared as its underlying integer, so this check
                    ' depends on which member has the value 0, not on its name.
                    If CType(InstallationsManager.Installations(InstallationId).Setup.Connection, Integer) = 0 Then
                        Return IInstallation.CONNECTIONS.MONOPHASIC.ToString
                    Else
                        Return IInstallation.CONNECTIONS.R.ToString
                    End If
                Case IInstallation.PHASES.PHASE2
                    Return IInstallation.CONNECTIONS.S.ToString
                Case IInstallation.PHASES.PHASE3
                    Return IInstallation.CONNECTIONS.T.ToString
                Case IInstallation.PHASES.TRIPHASIC
                    Return IInstallation.CONNECTIONS.TRIPHASIC.ToString
                Case Else
                    Return IInstallation.CONNECTIONS.MONOPHASIC.ToString
            End Select
        End Get
    End Property

End Class
