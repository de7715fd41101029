' Runs a request-and-reply polling loop with a GenIO board and turns each reply into the device
' model. Start clears the shared command queue and calls Run. After a 100 ms pause, Run sends
' either a queued command or a status request chosen by Mode and StatisticsEnabled, and arms the
' timeout. The reply handler or IsTimeout then calls Run again, so each reply or timeout leads to
' the next request. Replies fill the device's inputs, outputs, counters, incidences and actions;
' in statistics mode each reply requests the next read in a chain, and status replies also drive
' the autotest, the active action and the optional data log. Stopping takes two steps: Stop first
' only marks STOPPING, and the next Run or timeout calls it again to close the device.
Imports System.IO.Ports
Imports NLog


Public Class StatusProcess
    Inherits GenIOProcess
    ''' <summary>
    ''' ONLINE polls with the online status parameter and skips action parsing. MANUAL and AUTOMATIC
    ''' poll with the offline parameter and read the action count, and AUTOMATIC also steps the
    ''' autotest after each status reply.
    ''' </summary>
    Public Enum STATUS_MODE
        ONLINE
        MANUAL
        AUTOMATIC
    End Enum
    ''' <summary>
    ''' Stages advance in this order, skipping DO_TEST when the board has no digital outputs and
    ''' ACTIONS when it has no actions. DI_TEST and ACTIONS advance from status replies; DO_TEST
    ''' advances only through AutotestAdvance.
    ''' </summary>
    Public Enum AUTOTEST_STAGES
        DI_TEST
        DO_TEST
        ACTIONS
        ENDED
    End Enum

    Private BoardMapped As Boolean = False
    ''' <summary>
    ''' Set when more than one digital input reads ON in the same status during the input test; the
    ''' next status with no input ON then resets all input test states.
    ''' </summary>
    Private ErrorTest As Boolean
    ''' <summary>
    ''' Index of the digital output currently switched on by the output test, or -1 when none is.
    ''' </summary>
    Private OutOnTest As Integer = -1
    Private LogDataSw As IO.StreamWriter
    Private LogDataFs As IO.FileStream
    ''' <summary>
    ''' True until LogData has written the header row of names for the current log file.
    ''' </summary>
    Private LogDataNames As Boolean
    Private LogDataEnabled As Boolean

    Public Property Mode As STATUS_MODE
    ''' <summary>
    ''' The action whose progress is being followed. SetActiveAction sets it when an action starts,
    ''' and it is cleared when an ACTION reply reports completion.
    ''' </summary>
    Public Property ActiveAction As BoardAction
    ''' <summary>
    ''' When true, the idle poll and each statistics reply request counters, incidences and
    ''' incidence groups in turn instead of plain status.
    ''' </summary>
    Public Property StatisticsEnabled As Boolean = False
    Public Property AutotestStage As AUTOTEST_STAGES = AUTOTEST_STAGES.DI_TEST


    Public Sub New(ByVal Device As GenIODevice)
        oDevice = Device
        ' Timeouts raised by the base process come back here, so a request without a reply still
        ' leads to the next poll or to a stop.
        AddHandler OnTimeout, AddressOf IsTimeout
    End Sub

    ''' <summary>
    ''' Returns False without starting when there is no device. Clearing the shared command queue
    ''' drops commands left from an earlier run before the first poll.
    ''' </summary>
    Public Overrides Function Start() As Boolean
        If oDevice Is Nothing Then Return False
        oDevice.SetProtocol(GenIODevice.PROTOCOL_TYPES.STANDARD, 250)
        BoardMapped = False
        GenIOCommandsManager.Instance().Clear()
        Status = PROCESS_STATE.RUNNING
        Run()
        Return True
    End Function

    ''' <summary>
    ''' While running, this only marks STOPPING so the request in flight can finish; the device is
    ''' closed and ProcessEnd called when Stop runs again from Run or IsTimeout. When the process is
    ''' not running, it closes at once.
    ''' </summary>
    Public Overrides Function [Stop]() As Boolean
        If oDevice Is Nothing Then Return False

        If Status = PROCESS_STATE.RUNNING Then
            Status = PROCESS_STATE.STOPPING
        Else
            Status = PROCESS_STATE.STOPPED
            oDevice.Close()
            ProcessEnd()
        End If
        Return True
    End Function

    ''' <summary>
    ''' A timeout while running stops the process if the device is disconnected or the check throws,
    ''' and otherwise simply sends the next request; during STOPPING it completes the stop.
    ''' </summary>
    Public Overrides Sub IsTimeout(Ntries As Integer)
        If Status = PROCESS_STATE.RUNNING Then
            Log.Error(My.Resources.GenIOMsg.LogBdgTimeout)
            Try
                If Not oDevice.IsConnected Then
                    ' Setting STOPPING first makes the Stop call take its closing branch at once
                    ' instead of waiting for another cycle.
                    Status = PROCESS_STATE.STOPPING
                    [Stop]()
                Else
                    Run()
                End If

            Catch ex As Exception
                Status = PROCESS_STATE.STOPPING
                [Stop]()
            End Try
        ElseIf Status = PROCESS_STATE.STOPPING Then
            [Stop]()
        End If
    End Sub


    Private Sub oDevice_ConnectionError(ByVal Sender As Object) Handles oDevice.ConnectionError
        ' As in IsTimeout, setting STOPPING first makes Stop close the device and end the process
        ' now.
        Status = PROCESS_STATE.STOPPING
        [Stop]()
    End Sub


    ''' <summary>
    ''' Handles every reply: the first byte names the command and selects the parser, and most
    ''' parsers store byte 7 as LastError. After parsing, Run sends the next request, which keeps
    ''' the polling loop going.
    ''' </summary>
    Private Sub oDevice_IncommingData(ByVal Sender As Object, ByVal Data As List(Of Byte)) Handles oDevice.IncommingData
        Try
            ' The reply has arrived, so the pending timeout is cancelled before parsing; Run arms
            ' a new one for the next request.
            StopTimeout()

            Dim Command As GenIOCommand.GENIO_COMMANDS = CType(Data(0), GenIOCommand.GENIO_COMMANDS)
            Select Case Command
                Case GenIOCommand.GENIO_COMMANDS.STATUS
                    UpdateStatus(Data)
                ' Output switch replies need no parsing and go straight on to the next poll.
                Case GenIOCommand.GENIO_COMMANDS.OUTPUT_ON, GenIOCommand.GENIO_COMMANDS.OUTPUT_OFF
                Case GenIOCommand.GENIO_COMMANDS.ACTION
                    ' Byte 1 is the action result: 0 or 99 means still running, 255 means success,
                    ' and any other value is an error code shown in the message. Byte 2, when
                    ' present, selects a progress detail text. Completion clears ActiveAction so
                    ' SetActiveAction can accept the next one.
                    If Data(1) = 0 Or Data(1) = 99 Then
                        ActiveAction.State = BoardAction.STATES.RUNNING
                        If Data.Count > 2 Then ActiveAction.Message = oDevice.BoardInfo.GetActionsDetail(ActiveAction.Index, Data(2))

                    Else
                        If Data(1) = 255 Then
                            ActiveAction.Message = String.Format(My.Resources.GenIOMsg.StatusActionNoError)
                            ActiveAction.State = BoardAction.STATES.COMPLETED_SUCCESSFULL
                            ActiveAction = Nothing
                        Else
                            ActiveAction.Message = String.Format(My.Resources.GenIOMsg.StatusActionError & " {0}", Data(1))
                            ActiveAction.State = BoardAction.STATES.COMPLETED_ERRORS
                            ActiveAction = Nothing
                        End If
                    End If
                ' Counter replies are interpreted by the action last requested through Counter,
                ' not by anything in the reply itself.
                Case GenIOCommand.GENIO_COMMANDS.CONTADORES
                    Select Case Counter.CurrentAction
                        Case Counter.COUNTERS_ACTIONS.READ
                            With oDevice

                                ' Byte 1 is the counter count. The list is rebuilt only when the
                                ' count changes, so existing Counter objects persist across polls.
                                If Data(1) <> .Counters.Count Then ' Reconfiguro contadores
                                    .Counters.Clear()
                                    For i As Integer = 0 To Data(1) - 1
                                        .Counters.Add(New Counter(i))
                                        .Counters(i).Name = oDevice.BoardInfo.GetCounters(i)
                                    Next
                                End If
                                ' Counter data starts at byte 8, or at byte 10 when byte 5 is 0.
                                ' Each counter takes 8 bytes: a 32-bit total, then a 32-bit
                                ' partial, in the machine's byte order. Example: two counters with
                                ' byte 5 = 3 read totals at 8 and 16 and partials at 12 and 20.
                                Dim index As Integer = 8
                                If Data(5) = 0 Then index += 2
                                For i As Integer = 0 To .Counters.Count - 1
                                    .Counters(i).Total = BitConverter.ToUInt32(Data.ToArray(), index) : index += 4
                                    ' Readings above 5000000 are replaced by 0, for totals and
                                    ' partials alike.
                                    If .Counters(i).Total > 5000000 Then .Counters(i).Total = 0
                                    .Counters(i).Partial = BitConverter.ToUInt32(Data.ToArray(), index) : index += 4
                                    If .Counters(i).Partial > 5000000 Then .Counters(i).Partial = 0
                                Next
                                .LastError = Data(7)
                                ' Bytes 2, 3 and 4 form the timestamp as two-digit, two-digit and
                                ' full-year fields, with byte 4 counted from 2000.
                                .DataTimeStamp = String.Format("{0:D02}/{1:D02}/{2}", Data(2), Data(3), Data(4) + 2000)
                            End With
                            ' In statistics mode the counter read decides the next step. A pending
                            ' DELETE moves ClearCounters to DELETING and asks for an incidence
                            ' delete with three times the usual timeout; otherwise incidences are
                            ' read again with the default timeout.
                            If StatisticsEnabled Then
                                If oDevice.ClearCounters = GenIODevice.DELETE_STATES.DELETE Then
                                    oDevice.ClearCounters = GenIODevice.DELETE_STATES.DELETING
                                    Timeout = Globals.DefaultTimeout * 3
                                    Incidence.RequestIncidences(Incidence.INCIDENCES_ACTIONS.DELETE)
                                Else
                                    Timeout = Globals.DefaultTimeout
                                    Incidence.RequestIncidences(Incidence.INCIDENCES_ACTIONS.READ)
                                End If
                            End If
                        ' Last step of the clearing sequence: the partial counters are cleared, so
                        ' ClearCounters returns to IDLE and the incidence read cycle resumes.
                        Case Counter.COUNTERS_ACTIONS.DELETE_PARTIALS
                            oDevice.ClearCounters = GenIODevice.DELETE_STATES.IDLE
                            Incidence.RequestIncidences(Incidence.INCIDENCES_ACTIONS.READ)
                            Log.Info(My.Resources.GenIOMsg.LogStatusCountersDeleted)
                        Case Counter.COUNTERS_ACTIONS.DELETE_TOTALS

                    End Select

                Case GenIOCommand.GENIO_COMMANDS.ERRORES
                    Select Case Incidence.CurrentAction
                        Case Incidence.INCIDENCES_ACTIONS.READ
                            oDevice.UseOperation = True ' Al actualizar detectamos que formato tengo
                            oDevice.UseDateTime = False
                            ' Incidence entries start at byte 8, or 10 when byte 5 is 0, and take
                            ' 7 bytes each: an error code, a 32-bit operation count and a 16-bit
                            ' value. Example: a 38-byte reply with byte 5 = 0 gives (38 - 10) / 7
                            ' = 4 entries.
                            Dim index As Integer = 8
                            If Data(5) = 0 Then index += 2
                            Dim newsize As Integer = CInt((Data.Count - index) / 7)
                            With oDevice
                                If newsize <> .Incidences.Count Then ' Reconfiguro errores
                                    .Incidences.Clear()
                                    For i As Integer = 0 To newsize - 1
                                        .Incidences.Add(New Incidence(i))
                                    Next
                                End If
                                For i As Integer = 0 To .Incidences.Count - 1
                                    .Incidences(i).Name = oDevice.BoardInfo.GetErrors(Data(index + i * 7))
                                    ' The code byte is split into its high and low nibbles written
                                    ' in decimal, so &H2B becomes "2 11".
                                    .Incidences(i).GroupCode = ((Data(index + i * 7) And &HF0) >> 4).ToString() & " " & (Data(index + i * 7) And &HF).ToString()
                                    .Incidences(i).Value = BitConverter.ToUInt16(Data.ToArray(), index + i * 7 + 5)
                                    .Incidences(i).Operation = BitConverter.ToUInt32(Data.ToArray(), index + i * 7 + 1)
                                    ' Operation counts above 5000000 are shown as 0, as for
                                    ' counters.
                                    If .Incidences(i).Operation > 5000000 Then .Incidences(i).Operation = 0
                                Next
                                .LastError = Data(7)
                            End With

                            ' Incidence groups are read after incidences, the next link of the
                            ' statistics chain.
                            If StatisticsEnabled Then IncidenceGroup.RequestIncidencesGroups(IncidenceGroup.INCIDENCESGROUP_ACTIONS.READ)
                        ' Reply to the incidence delete of the clearing sequence; the chain
                        ' continues with the group read, just as after a normal read.
                        Case Incidence.INCIDENCES_ACTIONS.DELETE
                            If StatisticsEnabled Then IncidenceGroup.RequestIncidencesGroups(IncidenceGroup.INCIDENCESGROUP_ACTIONS.READ)
                        Case Incidence.INCIDENCES_ACTIONS.READ_ERROR_COUNTERS
                            Dim index As Integer = 8
                            If Data(5) = 0 Then index += 2
                            ' Byte 1 gives the number of 16-bit error-counter slots starting at
                            ' byte 8 or 10. Only slots with a positive value become
                            ' IncidenceGroups, and slot i is named by error i + 17. Example: slots
                            ' holding 0, 5, 0, 2 give two groups holding 5 and 2.
                            Dim NewSize As Integer = Data(1) ' Num Errores
                            With oDevice
                                Dim SlotsStart As Integer = index
                                Dim Size As Integer = NewSize
                                NewSize = 0
                                For i As Integer = 0 To Size - 1
                                    If BitConverter.ToInt16(Data.ToArray(), index + i * 2) > 0 Then
                                        NewSize += 1
                                    End If
                                Next
                                If NewSize <> .IncidenceGroups.Count Then
                                    .IncidenceGroups.Clear()
                                    For i As Integer = 0 To NewSize - 1
                                        .IncidenceGroups.Add(New IncidenceGroup(i))
                                    Next
                                End If
                                If NewSize > 0 Then ' Si solo retorno el cabecero no leo los datos
                                    ' A second pass over the same slots fills the groups in slot
                                    ' order; j advances only on positive slots, matching the count
                                    ' taken in the first pass.
                                    index = SlotsStart
                                    Dim j As Integer = 0
                                    For i As Integer = 0 To Size - 1
                                        If BitConverter.ToInt16(Data.ToArray(), index + i * 2) > 0 Then
                                            .IncidenceGroups(j).Name = .BoardInfo.GetErrors(i + 17)
                                            .IncidenceGroups(j).Value = BitConverter.ToUInt16(Data.ToArray(), index + i * 2)
                                            j += 1
                                        End If
                                    Next
                                End If
                                .LastError = Data(7)
                            End With
                            ' While ClearCounters is DELETING, the chain moves on to deleting
                            ' partial counters with a triple timeout. Otherwise it reads counters,
                            ' which in turn lead back to incidences.
                            If StatisticsEnabled Then
                                If oDevice.ClearCounters = GenIODevice.DELETE_STATES.DELETING Then
                                    Timeout = Globals.DefaultTimeout * 3
                                    Counter.RequestCounters(Counter.COUNTERS_ACTIONS.DELETE_PARTIALS)
                                Else
                                    Timeout = Globals.DefaultTimeout
                                    Counter.RequestCounters(Counter.COUNTERS_ACTIONS.READ)
                                End If
                            End If
                    End Select
                ' Dated incidence replies use the same 7-byte entries. Bytes 1-3 and 4-6 of each
                ' entry are two-digit date and time fields instead of an operation count and a
                ' value, so the device is switched to date-time format.
                Case GenIOCommand.GENIO_COMMANDS.ERRORES_DATE
                    oDevice.UseOperation = False ' Al actualizar detectamos que formato tengo
                    oDevice.UseDateTime = True
                    Dim index As Integer = 8
                    If Data(5) = 0 Then index += 2
                    Dim newsize As Integer = CInt((Data.Count - index) / 7)
                    With oDevice
                        If newsize <> .Incidences.Count Then ' Reconfiguro errores
                            .Incidences.Clear()
                            For i As Integer = 0 To newsize - 1
                                .Incidences.Add(New Incidence(i))
                            Next
                        End If
                        For i As Integer = 0 To .Incidences.Count - 1
                            .Incidences(i).Name = oDevice.BoardInfo.GetErrors(Data(index + i * 7))
                            .Incidences(i).GroupCode = ((Data(index + i * 7) And &HF0) >> 4).ToString() & " " & (Data(index + i * 7) And &HF).ToString()
                            .Incidences(i).OperationDate = String.Format("{0:D02}/{1:D02}/{2:D02}", Data(index + i * 7 + 1), Data(index + i * 7 + 2), Data(index + i * 7 + 3))
                            .Incidences(i).OperationTime = String.Format("{0:D02}/{1:D02}/{2:D02}", Data(index + i * 7 + 4), Data(index + i * 7 + 5), Data(index + i * 7 + 6))
                        Next
                        .LastError = Data(7)
                    End With
                    If StatisticsEnabled Then IncidenceGroup.RequestIncidencesGroups(IncidenceGroup.INCIDENCESGROUP_ACTIONS.READ)

                Case GenIOCommand.GENIO_COMMANDS.ERRORES_EXTENDED_HEADER
                    oDevice.UseOperation = True ' Al actualizar detectamos que formato tengo
                    oDevice.UseDateTime = False
                    Select Case Incidence.CurrentAction
                        Case Incidence.INCIDENCES_ACTIONS.READ
                            With oDevice
                                ' Extended incidences arrive as a header followed by data packets.
                                ' The header gives the total count in byte 1, sizes the list, and
                                ' resets the packet and stack positions before the first data
                                ' request.
                                Dim Newsize As Integer = Data(1)
                                If Newsize <> .Incidences.Count Then ' Reconfiguro errores
                                    .Incidences.Clear()
                                    For i As Integer = 0 To Data(1) - 1
                                        .Incidences.Add(New Incidence(i))
                                    Next
                                End If
                                .LastError = Data(7)
                            End With
                            Incidence.ExtendedPacketIndex = 0
                            Incidence.ExtendedStackIndex = 0
                            Incidence.RequestExtendedIncidences()
                    End Select
                Case GenIOCommand.GENIO_COMMANDS.ERRORES_EXTENDED_DATA
                    ' Each data packet carries 7-byte entries from byte 2, written into Incidences
                    ' at ExtendedStackIndex, which keeps running across packets. Example: 10
                    ' incidences and a 44-byte packet give 6 entries, leaving the index at 6 for
                    ' the next packet.
                    Dim qPaquetes As Integer = CInt((Data.Count - 2) / 7)
                    Dim index As Integer = 2
                    With oDevice
                        For i As Integer = 0 To qPaquetes - 1
                            .Incidences(Incidence.ExtendedStackIndex).Name = oDevice.BoardInfo.GetErrors(Data(index + i * 7))
                            .Incidences(Incidence.ExtendedStackIndex).GroupCode = ((Data(index + i * 7) And &HF0) >> 4).ToString() & " " & (Data(index + i * 7) And &HF).ToString()
                            .Incidences(Incidence.ExtendedStackIndex).Value = BitConverter.ToUInt16(Data.ToArray(), index + i * 7 + 5)
                            .Incidences(Incidence.ExtendedStackIndex).Operation = BitConverter.ToUInt32(Data.ToArray(), index + i * 7 + 1)
                            If .Incidences(Incidence.ExtendedStackIndex).Operation > 5000000 Then .Incidences(Incidence.ExtendedStackIndex).Operation = 0

                            Incidence.ExtendedStackIndex += 1
                            ' Entries past the incidence count in the last packet are ignored.
                            If Incidence.ExtendedStackIndex = .Incidences.Count Then Exit For
                        Next
                        ' A full list ends the extended read and moves on to groups; otherwise the
                        ' next packet is requested, but only in statistics mode.
                        If Incidence.ExtendedStackIndex = .Incidences.Count Then
                            If StatisticsEnabled Then IncidenceGroup.RequestIncidencesGroups(IncidenceGroup.INCIDENCESGROUP_ACTIONS.READ)
                        Else
                            Incidence.ExtendedPacketIndex += 1
                            If StatisticsEnabled Then Incidence.RequestExtendedIncidences()
                        End If
                    End With
            End Select

            ' Each handled reply triggers the next request.
            Run()


        Catch ex As Exception
            Log.Error("Communication Errors")
            Log.Error(ex)
            ' A reply that cannot be read is passed over as a timeout is, so polling goes on.
            Run()
        End Try
    End Sub


    ''' <summary>
    ''' Parses a status reply. Bytes 1-4 give the numbers of digital inputs, digital outputs, analog
    ''' inputs and analog outputs; byte 5 is the board id, byte 6 the action count and byte 7 the
    ''' last error, and I/O data starts at byte 8. Each list is rebuilt only when its count changes,
    ''' so existing objects persist between polls. Afterwards, depending on Mode, it steps the
    ''' autotest, writes the data log or polls the active action.
    ''' </summary>
    Private Sub UpdateStatus(ByVal Data As List(Of Byte))

        With oDevice
            If Data(1) <> .DigitalInputs.Count Then ' Reconfiguro entradas
                .DigitalInputs.Clear()
                For i As Integer = 0 To Data(1) - 1
                    .DigitalInputs.Add(New DigitalInput(i))
                Next
            End If
            If Data(2) <> .DigitalOutputs.Count Then ' Reconfiguro salidas
                .DigitalOutputs.Clear()
                For i As Integer = 0 To Data(2) - 1
                    .DigitalOutputs.Add(New DigitalOutput(i))
                Next
            End If

            If Data(3) <> .AnalogInputs.Count Then ' Reconfiguro entradas
                .AnalogInputs.Clear()
                For i As Integer = 0 To Data(3) - 1
                    .AnalogInputs.Add(New AnalogInput(i))
                Next
            End If
            If Data(4) <> .AnalogOutputs.Count Then ' Reconfiguro salidas
                .AnalogOutputs.Clear()
                For i As Integer = 0 To Data(4) - 1
                    .AnalogOutputs.Add(New AnalogOutput(i))
                Next
            End If

            ' Actions are read only outside ONLINE mode, and each new action reports its start to
            ' SetActiveAction.
            If Mode <> STATUS_MODE.ONLINE Then
                If Data(6) <> .Actions.Count Then
                    .Actions.Clear()
                    For i As Integer = 0 To Data(6) - 1
                        .Actions.Add(New BoardAction(i))
                        AddHandler .Actions(.Actions.Count - 1).OnStartAction, AddressOf SetActiveAction
                    Next
                End If
                oDevice.ExtendedData = True
            Else
                oDevice.ExtendedData = False

            End If
            .BoardId = Data(5) ' ??? Protecciones SCH
            ' Digital states are packed 2 bits each, four per byte, lowest bits first; mask and
            ' indexbit move by 2 bits and wrap to the next byte after four. Example: 6 inputs use
            ' byte 8 for inputs 0-3 and the low half of byte 9 for inputs 4-5.
            Dim index As Integer = 0
            Dim bytebuffer As Integer = 8
            Dim mask As Byte = &H3
            Dim indexbit As Byte = 0
            For Each Input As DigitalInput In .DigitalInputs
                index += 1
                Input.State = CType((Data(bytebuffer) And mask) >> (indexbit And &H7), DigitalInput.STATES)
                indexbit = CType((indexbit + 2), Byte)
                mask <<= 2
                If indexbit = 8 Then
                    bytebuffer += 1
                    indexbit = 0
                    mask = 3
                End If
            Next
            ' If the last byte was filled exactly, bytebuffer already points past it, so it is
            ' stepped back before the common increment; either way outputs start at the byte after
            ' the last one used. Example: 4 inputs end at 9 with indexbit 0 and go back to 8, then
            ' forward to 9; 6 inputs end at 9 with indexbit 4 and move to 10; no inputs start
            ' outputs at byte 8.
            If indexbit = 0 Then bytebuffer -= 1
            index = 0
            bytebuffer += 1
            mask = 3
            indexbit = 0
            For Each Output As DigitalOutput In .DigitalOutputs
                index += 1
                Output.State = CType((Data(bytebuffer) And mask) >> (indexbit And &H7), DigitalOutput.STATES)
                indexbit = CType((indexbit + 2), Byte)
                mask <<= 2
                If indexbit = 8 Then
                    bytebuffer += 1
                    indexbit = 0
                    mask = 3
                End If
            Next
            ' Same alignment as for inputs, so analog values start at the byte after the last
            ' output byte.
            If indexbit = 0 Then bytebuffer -= 1
            index = 0
            bytebuffer += 1
            ' Analog values are 16 bits with the high byte first; for example, bytes &H01 and &H2C
            ' give 300.
            For Each AInput As AnalogInput In .AnalogInputs
                index += 1
                AInput.Value = (CType(Data(bytebuffer), UShort) << 8) + Data(bytebuffer + 1)
                bytebuffer += 2
            Next
            index = 0
            For Each AOutput As AnalogOutput In .AnalogOutputs
                index += 1
                AOutput.Value = (CType(Data(bytebuffer), UShort) << 8) + Data(bytebuffer + 1)
                bytebuffer += 2
            Next

            ' A board id byte of 0 means a 16-bit id, high byte first, follows the analog values.
            If Data(5) = 0 Then
                If oDevice.BoardId = 0 Then
                    oDevice.BoardId = (CType(Data(bytebuffer), UShort) << 8) + Data(bytebuffer + 1)
                End If
                bytebuffer += 2
            End If

            ' Version and reference are optional trailing fields, each read only when at least two
            ' bytes remain. The version is shown as two decimal numbers joined by a dot.
            If Data.Count > bytebuffer + 1 Then
                oDevice.BoardVersion = Data(bytebuffer).ToString() & "." & Data(bytebuffer + 1).ToString()
                bytebuffer += 2
            End If

            If Data.Count > bytebuffer + 1 Then
                Dim sReference As String = ""
                For i As Integer = 0 To Math.Min(7, Data.Count - bytebuffer - 1)
                    ' The reference is up to 8 bytes, one character per byte, and ends with the reply.
                    sReference &= ChrW(Data(bytebuffer + i))
                Next
                ' The position moves past the full 8-byte field even when the reply is shorter.
                bytebuffer += 8
                oDevice.BoardReference = sReference
            End If

            Log.Info("DI:{0} DO:{1} AI:{2} AO:{3} v->{4}", _
                      .DigitalInputs.Count, _
                      .DigitalOutputs.Count, _
                      .AnalogInputs.Count, _
                      .AnalogOutputs.Count, _
                      .BoardVersion)
            .LastError = Data(7)
        End With
        ' These follow-up steps run after the device model is updated, so they see this reply's
        ' states.
        If Mode = STATUS_MODE.AUTOMATIC Then AutotestRun()
        If Mode = STATUS_MODE.ONLINE AndAlso LogDataEnabled Then LogData()
        If ActiveAction IsNot Nothing Then ActiveAction.RequestActionStatus()
    End Sub

    ''' <summary>
    ''' Steps the autotest from the latest status. In DI_TEST, for each status, the first input
    ''' found ON is marked CHECKED and any further ON input is marked TEST_ERROR; the stage is
    ''' complete once every input is CHECKED. DO_TEST does nothing here, and ACTIONS completes when
    ''' every action has completed successfully.
    ''' </summary>
    Public Sub AutotestRun()
        Select Case AutotestStage
            Case AUTOTEST_STAGES.DI_TEST
                ' Todas a 0 menos una !!
                Dim Change As Boolean = False
                Dim Completed As Boolean = True
                For Each Din As DigitalInput In oDevice.DigitalInputs
                    If Din.State = DigitalInput.STATES.ON Then
                        If Not Change Then
                            Din.TestState = Autotest.AUTOTEST_STATES.CHECKED
                            Change = True
                        Else
                            Din.TestState = Autotest.AUTOTEST_STATES.TEST_ERROR
                            ErrorTest = True
                        End If
                    End If
                    If Din.TestState <> Autotest.AUTOTEST_STATES.CHECKED Then Completed = False
                Next
                ' After an error, the first status with no input ON clears every input test state,
                ' so the input test starts over.
                If Not Change And ErrorTest Then
                    ErrorTest = False
                    For Each Din As DigitalInput In oDevice.DigitalInputs
                        Din.TestState = Autotest.AUTOTEST_STATES.IDLE
                    Next
                End If
                ' With no inputs at all, Completed stays true and the stage ends at once.
                If Completed Then
                    If oDevice.DigitalOutputs.Count > 0 Then
                        Log.Info(My.Resources.GenIOMsg.AutotestDigitalOutsStart)
                        AutotestStage = AUTOTEST_STAGES.DO_TEST
                    ElseIf oDevice.Actions.Count > 0 Then
                        Log.Info(My.Resources.GenIOMsg.AutotestActionsStarted)
                        AutotestStage = AUTOTEST_STAGES.ACTIONS
                    Else
                        AutotestStage = AUTOTEST_STAGES.ENDED
                        Log.Info(My.Resources.GenIOMsg.AutotestCompleted)
                    End If
                End If
            Case AUTOTEST_STAGES.DO_TEST
            Case AUTOTEST_STAGES.ACTIONS
                Dim Completed As Boolean = True
                ' Successful actions are marked CHECKED as they finish; the stage also ends at
                ' once when the board has no actions.
                For Each Action As BoardAction In oDevice.Actions
                    If Action.State <> BoardAction.STATES.COMPLETED_SUCCESSFULL Then
                        Completed = False
                    Else
                        Action.TestState = Autotest.AUTOTEST_STATES.CHECKED
                    End If
                Next
                If Completed Then
                    AutotestStage = AUTOTEST_STAGES.ENDED
                    Log.Info(My.Resources.GenIOMsg.AutotestCompleted)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Moves the output test forward one step per call. The first call switches output 0 on; each
    ''' later call switches the current output off, marks it CHECKED and switches the next one on
    ''' after 500 ms. After the last output, all test states return to IDLE and the stage moves to
    ''' ACTIONS or ENDED. At least one output is needed, and AutotestRun enters DO_TEST only when
    ''' outputs exist.
    ''' </summary>
    Public Sub AutotestAdvance()
        Select Case AutotestStage
            Case AUTOTEST_STAGES.DO_TEST
                If OutOnTest = -1 Then
                    Log.Info(My.Resources.GenIOMsg.AutotestDigitalOutsStarted)
                    OutOnTest = 0
                    oDevice.DigitalOutputs(OutOnTest).DoOn()
                Else
                    oDevice.DigitalOutputs(OutOnTest).DoOff()
                    oDevice.DigitalOutputs(OutOnTest).TestState = Autotest.AUTOTEST_STATES.CHECKED
                    If OutOnTest = oDevice.DigitalOutputs.Count - 1 Then
                        OutOnTest = -1
                        Log.Info(My.Resources.GenIOMsg.AutotestDigitalOutsCompleted)
                        For Each DOut As DigitalOutput In oDevice.DigitalOutputs
                            DOut.TestState = Autotest.AUTOTEST_STATES.IDLE
                        Next
                        If oDevice.Actions.Count > 0 Then
                            Log.Info(My.Resources.GenIOMsg.AutotestActionsStarted)
                            AutotestStage = AUTOTEST_STAGES.ACTIONS
                        Else
                            AutotestStage = AUTOTEST_STAGES.ENDED
                            Log.Info(My.Resources.GenIOMsg.AutotestCompleted)
                        End If
                    Else
                        OutOnTest += 1
                        ' The delayed switch-on runs on a separate task and reads OutOnTest when
                        ' it runs, not when it is created.
                        Dim NextOnTask As New Task(Sub()
                                                       Threading.Thread.Sleep(500)
                                                       oDevice.DigitalOutputs(OutOnTest).DoOn()
                                                   End Sub)
                        NextOnTask.Start()
                    End If
                End If
            Case AUTOTEST_STAGES.ACTIONS
        End Select
    End Sub

    ''' <summary>
    ''' Only one action is followed at a time; a second start while one is active is logged and not
    ''' tracked.
    ''' </summary>
    Private Sub SetActiveAction(ByVal Sender As BoardAction)
        If ActiveAction Is Nothing Then
            ActiveAction = Sender
        Else
            Log.Error(My.Resources.GenIOMsg.LogStatusErrorTwiceAction)
        End If
    End Sub

    ''' <summary>
    ''' Creates or overwrites the file and marks the name header as pending; LogData writes rows on
    ''' each ONLINE status reply.
    ''' </summary>
    Public Sub EnableDataLogging(ByVal FileName As String)
        LogDataFs = New IO.FileStream(FileName, IO.FileMode.Create)
        LogDataSw = New IO.StreamWriter(LogDataFs)
        LogDataNames = True
        LogDataEnabled = True
        Log.Info(My.Resources.GenIOMsg.LoggingData)
    End Sub

    ''' <summary>
    ''' Closing the writer also closes its file stream. When logging is off, this does nothing but
    ''' clear the flag.
    ''' </summary>
    Public Sub DisableDataLogging()
        If LogDataEnabled = True Then
            LogDataSw.Close()
            Log.Info(My.Resources.GenIOMsg.LoggingEndData)
        End If
        LogDataEnabled = False
    End Sub

    ''' <summary>
    ''' Writes one semicolon-separated row per call: the header of names on the first call, then
    ''' digital states as 0 for OFF and 1 otherwise, then raw analog values. Each row is ended by
    ''' the WriteLine at the start of the next call, so the last row has no line break.
    ''' </summary>
    Private Sub LogData()
        If LogDataNames Then
            LogDataNames = False
            For Each DIn As DigitalInput In oDevice.DigitalInputs
                LogDataSw.Write(DIn.Name & ";")
            Next
            For Each DOut As DigitalOutput In oDevice.DigitalOutputs
                LogDataSw.Write(DOut.Name & ";")
            Next
            For Each AIn As AnalogInput In oDevice.AnalogInputs
                LogDataSw.Write(AIn.Name & ";")
            Next
            For Each AOut As AnalogOutput In oDevice.AnalogOutputs
                LogDataSw.Write(AOut.Name & ";")
            Next
        End If
        LogDataSw.WriteLine("")
        For Each DIn As DigitalInput In oDevice.DigitalInputs
            If DIn.State = DigitalInput.STATES.OFF Then
                LogDataSw.Write("0;")
            Else
                LogDataSw.Write("1;")
            End If
        Next
        For Each DOut As DigitalOutput In oDevice.DigitalOutputs
            If DOut.State = DigitalOutput.STATES.OFF Then
                LogDataSw.Write("0;")
            Else
                LogDataSw.Write("1;")
            End If
        Next
        For Each AIn As AnalogInput In oDevice.AnalogInputs
            LogDataSw.Write(AIn.Value.ToString() & ";")
        Next
        For Each AOut As AnalogOutput In oDevice.AnalogOutputs
            LogDataSw.Write(AOut.Value.ToString() & ";")
        Next

    End Sub

    ''' <summary>
    ''' Sends one request per call after a 100 ms pause that paces the polling. Queued commands go
    ''' first. Otherwise a status request with the online or offline parameter is built; in
    ''' statistics mode, an incidence read is requested and the next command is then taken from the
    ''' queue. The timeout is armed before writing so that a missing reply reaches IsTimeout.
    ''' </summary>
    Public Overrides Async Sub Run()
        Dim Command As GenIOCommand = Nothing
        Await Task.Delay(100)
        If Status = PROCESS_STATE.RUNNING Then
            StartTimeout()
            If GenIOCommandsManager.Instance().Commands.Count > 0 Then
                Command = GenIOCommandsManager.Instance().Get()

            Else
                If Mode = STATUS_MODE.ONLINE Then
                    If Not StatisticsEnabled Then
                        Command = New GenIOCommand(GenIOCommand.GENIO_COMMANDS.STATUS, GenIOCommand.PARAMETERS.STATUS_ONLINE)
                    Else
                        Incidence.RequestIncidences(Incidence.INCIDENCES_ACTIONS.READ)
                        Command = GenIOCommandsManager.Instance().Get()
                    End If
                ElseIf Mode = STATUS_MODE.MANUAL Or Mode = STATUS_MODE.AUTOMATIC Then
                    If Not StatisticsEnabled Then
                        Command = New GenIOCommand(GenIOCommand.GENIO_COMMANDS.STATUS, GenIOCommand.PARAMETERS.STATUS_OFFLINE)
                    Else
                        Incidence.RequestIncidences(Incidence.INCIDENCES_ACTIONS.READ)
                        Command = GenIOCommandsManager.Instance().Get()
                    End If
                End If
            End If
            oDevice.Write(GenIOCommandsManager.Instance().DoPackage(Command))
        ElseIf Status = PROCESS_STATE.STOPPING Then
            ' When a stop was requested, the loop ends here by calling Stop again, which now takes
            ' its closing branch.
            [Stop]()
        End If
    End Sub
End Class
