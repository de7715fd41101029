''' <summary>
''' An energy meter polled through the cards channel. MODELS names are stored in the database.
''' </summary>
Public Interface IEnergyAnalyzer
    Inherits ICardSubscriptor
    Enum MODELS
        CUSTOM
        ELECTRIC_BUILDING
        ELECTRIC_BUILDING_EV
        SOLAR
        ELECTRIC_PARTIAL_BUILDING
        ELECTRIC_PARTIAL_EV
    End Enum
    Class EAMeasures
        Public Property Voltage As Single
        Public Property Current As Single
        Public Property Power As Single
    End Class
    Property Phase1 As EAMeasures
    Property Phase2 As EAMeasures
    Property Phase3 As EAMeasures
    Property IsTimeout As Boolean
    Event OnMeasuresUpdated(Ea As IEnergyAnalyzer)
    Event OnTimeOut(EA As IEnergyAnalyzer)
End Interface
