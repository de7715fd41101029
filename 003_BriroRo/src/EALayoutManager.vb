' Works out which energy-analyzer models an installation can still take, split into global meters
' and partial meters per phase. The constructor stores the installation id and runs Evaluate.
' Evaluate fills five lists with the default offers, then removes entries according to the
' analyzers already stored for that installation in DbStore. The CanAdd methods only check whether
' the matching lists still hold anything. The lists are built once, in the constructor, so changes
' made in the store later are not seen by an existing instance.
Imports MasterSlaveInterface
Imports DataStore.Models
Imports DataStore

Public Class EALayoutManager
    ''' <summary>
    ''' Global models still offered; Evaluate starts it with CUSTOM, ELECTRIC_BUILDING,
    ''' ELECTRIC_BUILDING_EV and SOLAR.
    ''' </summary>
    Property EAGlobals As New List(Of IEnergyAnalyzer.MODELS)
    ''' <summary>
    ''' Partial models offered for a three-phase connection; EAPartialsR, S and T below hold the
    ''' same offers for each single phase.
    ''' </summary>
    Property EAPartials As New List(Of IEnergyAnalyzer.MODELS)
    Property EAPartialsR As New List(Of IEnergyAnalyzer.MODELS)
    Property EAPartialsS As New List(Of IEnergyAnalyzer.MODELS)
    Property EAPartialsT As New List(Of IEnergyAnalyzer.MODELS)


    Property InstallationId As Integer
    ''' <summary>
    ''' Evaluate runs here, so the lists reflect the stored analyzers at construction time only.
    ''' </summary>
    Public Sub New(ByVal InstallationId As Integer)
        Me.InstallationId = InstallationId
        Evaluate()
    End Sub

    ''' <summary>
    ''' True while any global option remains; for example, with only a SOLAR meter stored, three
    ''' building/custom entries remain, so this returns True.
    ''' </summary>
    Public Function CanAddGlobalMeter() As Boolean

        If EAGlobals.Count > 0 Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' TRIPHASIC checks EAPartials, PHASE1 checks EAPartialsR, PHASE2 checks EAPartialsS and PHASE3
    ''' checks EAPartialsT; any other phase value returns False.
    ''' </summary>
    Public Function CanAddPartialMeter(ByVal Phase As IInstallation.PHASES) As Boolean

        Select Case Phase
            Case IInstallation.PHASES.TRIPHASIC
                If EAPartials.Count > 0 Then
                    Return True
                End If
            Case IInstallation.PHASES.PHASE1
                If EAPartialsR.Count > 0 Then
                    Return True
                End If
            Case IInstallation.PHASES.PHASE2
                If EAPartialsS.Count > 0 Then
                    Return True
                End If
            Case IInstallation.PHASES.PHASE3
                If EAPartialsT.Count > 0 Then
                    Return True
                End If
            Case Else
                Return False
        End Select
        Return False

    End Function
    ''' <summary>
    ''' True if any phase still accepts a partial; for example, one partial on R empties EAPartials
    ''' and EAPartialsR, but S and T keep their entries, so this is True while
    ''' CanAddPartialMeter(TRIPHASIC) is False.
    ''' </summary>
    Public Function CanAddPartialMeter() As Boolean
        If EAPartials.Count > 0 OrElse EAPartialsR.Count > 0 OrElse EAPartialsS.Count > 0 OrElse EAPartialsT.Count > 0 Then
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' Clearing first keeps a second run from duplicating the default entries.
    ''' </summary>
    Private Sub Evaluate()
        'Clear values
        EAGlobals.Clear()
        EAPartials.Clear()
        EAPartialsR.Clear()
        EAPartialsS.Clear()
        EAPartialsT.Clear()
        'Setup Global Default
        EAGlobals.AddRange(New List(Of IEnergyAnalyzer.MODELS) From {
                               IEnergyAnalyzer.MODELS.CUSTOM,
                               IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING,
                               IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING_EV,
                               IEnergyAnalyzer.MODELS.SOLAR
                                            }
                           )
        'Setup Partials
        EAPartials.AddRange(New List(Of IEnergyAnalyzer.MODELS) From {
                                IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING,
                                    IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                               }
                           )


        EAPartialsR.AddRange(New List(Of IEnergyAnalyzer.MODELS) From {
                                IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING,
                                    IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                               }
                           )

        EAPartialsS.AddRange(New List(Of IEnergyAnalyzer.MODELS) From {
                                IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING,
                                    IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                               }
                           )


        EAPartialsT.AddRange(New List(Of IEnergyAnalyzer.MODELS) From {
                                IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING,
                                    IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV
                                               }
                           )

        'Existing energy analyzers
        Dim ListM = New DbStore().GetAllEnergyAnalyzers(InstallationId)

        ' Each stored analyzer only removes options and never adds any, so the result does not
        ' depend on the order of ListM.
        For Each AM In ListM

            ' Enum.Parse needs AM.Type to be an enum member name or a numeric value, otherwise it
            ' throws an ArgumentException and the constructor fails.
            Dim ModelType = [Enum].Parse(GetType(IEnergyAnalyzer.MODELS), AM.Type)
            'Case eanalyzer is a global meter
            If ModelType = IEnergyAnalyzer.MODELS.CUSTOM OrElse
                ModelType = IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING OrElse
                ModelType = IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING_EV Then
                'A global meter already exists, remove global options
                EAGlobals.Remove(IEnergyAnalyzer.MODELS.CUSTOM)
                ' List.Remove does nothing when the value is already gone, so several stored
                ' global meters are harmless.
                EAGlobals.Remove(IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING)
                EAGlobals.Remove(IEnergyAnalyzer.MODELS.ELECTRIC_BUILDING_EV)

            ElseIf ModelType = IEnergyAnalyzer.MODELS.SOLAR Then
                'Solar should be added one by one of the charging point
                EAGlobals.Remove(IEnergyAnalyzer.MODELS.SOLAR)

            ElseIf ModelType = IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_EV OrElse
                ModelType = IEnergyAnalyzer.MODELS.ELECTRIC_PARTIAL_BUILDING Then

                'Remove partial options for the connected phase
                Dim Connection = [Enum].Parse(GetType(IInstallation.CONNECTIONS), AM.Connection)

                ' A three-phase partial blocks every partial option. A partial on R, S or T blocks
                ' the three-phase option and its own phase, leaving the other two phases open.
                ' Connection values not listed here remove nothing.
                Select Case Connection
                    Case IInstallation.CONNECTIONS.TRIPHASIC
                        EAPartials.Clear()
                        EAPartialsR.Clear()
                        EAPartialsS.Clear()
                        EAPartialsT.Clear()

                    Case IInstallation.CONNECTIONS.R
                        EAPartials.Clear()
                        EAPartialsR.Clear()
                    Case IInstallation.CONNECTIONS.S
                        EAPartials.Clear()
                        EAPartialsS.Clear()
                    Case IInstallation.CONNECTIONS.T
                        EAPartials.Clear()
                        EAPartialsT.Clear()

                End Select

            End If


        Next

    End Sub
End Class
