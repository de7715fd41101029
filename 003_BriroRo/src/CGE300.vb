' Decodes readings from a three-phase energy meter that are delivered as answer cards by a card
' manager. The constructor turns a stored record into an EnergyAnalyzerSetup and registers the
' meter with a manager. GenerateProfileCard tells that manager which Modbus block to poll.
' ProcessCard then decodes each answer into the Phase1 to Phase3 measures and raises
' OnMeasuresUpdated. IsTimeout carries state between answers, so the meter error is added once
' when a timeout begins and cleared when a good answer follows.
Imports System.Net.NetworkInformation


Public Class CGE300 : Implements IEnergyAnalyzer

    Private Const ModbusBaseAddress As UInt16 = 0
    ''' <summary>
    ''' 0x32 is 50 registers. It goes into the profile payload as the single byte after the base
    ''' address.
    ''' </summary>
    Private Const ModbusWords As Byte = &H32

    Public Property Setup As EnergyAnalyzerSetup
    ''' <summary>
    ''' Each phase object is created once with the instance and then updated in place on every
    ''' decoded answer.
    ''' </summary>
    Public Property Phase1 As New IEnergyAnalyzer.EAMeasures Implements IEnergyAnalyzer.Phase1
    Public Property Phase2 As New IEnergyAnalyzer.EAMeasures Implements IEnergyAnalyzer.Phase2
    Public Property Phase3 As New IEnergyAnalyzer.EAMeasures Implements IEnergyAnalyzer.Phase3

    Public ReadOnly Property Id As Byte Implements ICardSubscriptor.Id
        Get
            Return Setup.Id
        End Get
    End Property

    ''' <summary>
    ''' Keeps whether the last answer was a timeout, so ProcessCard can tell when the timeout state
    ''' starts and when it ends.
    ''' </summary>
    Public Property IsTimeout As Boolean Implements IEnergyAnalyzer.IsTimeout


    ''' <summary>
    ''' Swaps the two bytes inside each 16-bit word and then reads four bytes with BitConverter, so
    ''' on a little-endian machine the low word comes first and each word is big-endian. For
    ''' example, bytes 00 01 00 00 become 01 00 00 00, which reads as 1. The swap changes the array
    ''' it is given; callers pass a fresh ToArray copy each time, so the payload itself is not
    ''' touched.
    ''' </summary>
    Private Function GetUInt32(Data As Byte(), Index As Integer) As UInteger

        Dim aux As Byte
        aux = Data(Index)
        Data(Index) = Data(Index + 1)
        Data(Index + 1) = aux

        aux = Data(Index + 2)
        Data(Index + 2) = Data(Index + 3)
        Data(Index + 3) = aux

        Return BitConverter.ToUInt32(Data, Index)

    End Function


    Public Event OnMeasuresUpdated(Ea As IEnergyAnalyzer) Implements IEnergyAnalyzer.OnMeasuresUpdated
    Private Event OnTimeout(EA As IEnergyAnalyzer) Implements IEnergyAnalyzer.OnTimeOut

    ''' <summary>
    ''' Enum.Parse throws if the stored Type, Protocol or Connection text names no member of its
    ''' enum, and in that case the meter is not registered.
    ''' </summary>
    Public Sub New(EASetup As DataStore.Models.EnergyAnalyzers)

        Setup = New EnergyAnalyzerSetup With {
            .Id = EASetup.Id,
          .Type = [Enum].Parse(GetType(IEnergyAnalyzer.MODELS), EASetup.Type),
          .Name = EASetup.Name,
          .Address = EASetup.Address,
          .IpAddress = EASetup.IpAddress,
          .Channel = EASetup.Channel,
          .InstallationId = EASetup.InstallationId,
          .Protocol = [Enum].Parse(GetType(IProtocol.PROTOCOLS), EASetup.Protocol),
          .PollingInterval = EASetup.PollingInterval,
          .Connection = CInt([Enum].Parse(GetType(IInstallation.CONNECTIONS), EASetup.Connection))
        }

        If Setup.Type <> IEnergyAnalyzer.MODELS.CUSTOM Then
            ' When the first manager works on the serial-server channel, the meter registers there
            ' and Setup.Channel is not used.
            If CardsManager.Managers(0).ChannelId = Common.CHANNELS.SERIAL_SERVER Then

                CardsManager.GetManager(Common.CHANNELS.SERIAL_SERVER).Register(Me)
            Else
                CardsManager.GetManager(Setup.Channel).Register(Me)
            End If
        End If
    End Sub

    Public Function GenerateProfileCard() As CardProfile Implements ICardSubscriptor.GenerateProfileCard
        Dim ProfileCard As New CardProfile With {
         .Owner = Setup.Id,
         .DeviceType = CardProfile.DEVICE_TYPES.METER,
         .Address = Setup.Address,
         .Channel = Setup.Channel,
         .PollingTime = Setup.PollingInterval,
         .Protocol = Setup.Protocol,
         .Payload = New List(Of Byte)
        }

        ' The payload is three bytes in all: two bytes for the base address in machine byte order,
        ' then the word count.
        ProfileCard.Payload.AddRange(BitConverter.GetBytes(ModbusBaseAddress))
        ProfileCard.Payload.Add(ModbusWords)

        Common.Log.Info($"Generate Profile for Meter {Setup.Name}")

        Return ProfileCard
    End Function

    ''' <summary>
    ''' Only ANSWER cards are handled. Any other card type returns True and changes nothing.
    ''' </summary>
    Public Function ProcessCard(Card As Card) As Task(Of Boolean) Implements ICardSubscriptor.ProcessCard
        Select Case Card.Type
            Case Card.CARD_TYPES.ANSWER
                Dim CardAnswer As CardAnswer = Card
                Dim i As Integer


                If CardAnswer.IsTimeout Then
                    Common.Log.Error($"Timeout Card received from {Setup.Name}")

                    ' The error is added only when the meter moves from answering to timing out,
                    ' and the owner key must match the one Clear uses below.
                    If IsTimeout = False Then
                        ErrorsManager.Add($"EA_{Setup.Name}_{Setup.Address}", UserError.ERROR_CODES.NO_RS485_ENERGY_ANALYZER)
                    End If

                    IsTimeout = True

                    RaiseEvent OnTimeout(Me)
                    ' A timeout leaves all phase measures at their last values and does not raise
                    ' OnMeasuresUpdated.
                    Return Task.FromResult(False)


                ElseIf IsTimeout = True Then
                    ' The first good answer after a timeout removes the error that the timeout
                    ' added.
                    ErrorsManager.Clear($"EA_{Setup.Name}_{Setup.Address}", UserError.ERROR_CODES.NO_RS485_ENERGY_ANALYZER)

                End If

                IsTimeout = False

                Select Case Setup.Connection


                    ' For these connections the block is read as three voltages at offsets 2, 6
                    ' and 10, three currents at 26, 30 and 34, and three powers at 38, 42 and 46.
                    Case IInstallation.CONNECTIONS._3P3N,
                IInstallation.CONNECTIONS._3P4N,
                IInstallation.CONNECTIONS.ARON,
                IInstallation.CONNECTIONS.COMPOUND

                        ' Only a payload of exactly 102 bytes is decoded. Any other length keeps
                        ' the old values, but OnMeasuresUpdated is still raised below.
                        If CardAnswer.Payload.Count = 102 Then


                            i = 2
                            Phase1.Voltage = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            ' Voltage is scaled down by 10, so a raw 2300 gives 230. Current is
                            ' scaled by 1000 and power by 10.
                            Phase1.Voltage /= 10
                            i += 4

                            Phase2.Voltage = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase2.Voltage /= 10
                            i += 4

                            Phase3.Voltage = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase3.Voltage /= 10
                            ' The offset jumps from 10 to 26, skipping the 12 bytes in between.
                            i = 26

                            Phase1.Current = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase1.Current /= 1000
                            i += 4

                            Phase2.Current = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase2.Current /= 1000
                            i += 4

                            Phase3.Current = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase3.Current /= 1000
                            i += 4

                            Phase1.Power = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase1.Power /= 10
                            i += 4

                            Phase2.Power = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase2.Power /= 10
                            i += 4

                            Phase3.Power = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase3.Power /= 10

                        End If

                    ' Phase 1 of the same layout: voltage at 2, current at 26, power at 38.
                    ' Phases 2 and 3 keep their last values.
                    Case IInstallation.CONNECTIONS._1P1N, IInstallation.CONNECTIONS.SINGLE
                        If CardAnswer.Payload.Count = 102 Then


                            i = 2
                            Phase1.Voltage = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase1.Voltage /= 10
                            i = 26

                            Phase1.Current = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase1.Current /= 1000
                            i = 38

                            Phase1.Power = GetUInt32(CardAnswer.Payload.ToArray(), i)
                            Phase1.Power /= 10

                        End If

                End Select

                ' Raised for every answer that is not a timeout, including one whose payload
                ' length or connection type caused no decoding.
                RaiseEvent OnMeasuresUpdated(Me)



        End Select

        Return Task.FromResult(True)
    End Function


    ''' <summary>
    ''' Always reports success and sends nothing.
    ''' </summary>
    Public Function SendCard(Card As Card) As Boolean Implements ICardSubscriptor.SendCard

        Return True

    End Function


End Class
