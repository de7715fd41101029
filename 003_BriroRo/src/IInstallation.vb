''' <summary>
''' Phases and connections of an installation, its connectors and meters. CONNECTIONS names are
''' stored in the database.
''' </summary>
Public Interface IInstallation
    Enum PHASES
        PHASE1
        PHASE2
        PHASE3
        TRIPHASIC
    End Enum
    Enum CONNECTIONS
        MONOPHASIC = 0
        TRIPHASIC
        R
        S
        T
        _1P1N
        _3P3N
        _3P4N
        ARON
        COMPOUND
        [SINGLE]
    End Enum
End Interface
