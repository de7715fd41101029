' Turns one stored installation record into a running power-balancing setup and then drives it
' from clock events. The constructor loads the installation's charge points, sets their polling
' intervals by channel and always creates a triphasic balancer. It adds a monophasic balancer for
' each phase that the loaded charge points use, and links each of them to the triphasic one. Start
' should then be called, so the monophasic balancers update their power before the triphasic one
' does. After that, the minute handler runs firmware checks, reboots and the daily report, the
' hour handler purges old data, and the second handler reports status to the master when this
' installation is a slave.
Imports GenIOMobilLib
Imports NLog

Public Class Installation

    ''' <summary>
    ''' Shared, and used to stop the application right after a reboot is requested, so it must be
    ''' assigned before any firmware or reboot path runs.
    ''' </summary>
    Public Shared lifeTime As Microsoft.Extensions.Hosting.IApplicationLifetime

    Public Property Setup As InstallationSetup
    ''' <summary>
    ''' Keyed by phase: one balancer per key, with TRIPHASIC and at most one entry for each of
    ''' PHASE1 to PHASE3.
    ''' </summary>
    Public Balancers As New Dictionary(Of IInstallation.PHASES, Balancer)
    Public CPManager As ChargePointsManager
    Public Property PersistenceDataDays As Integer
    Public Property ReportDailyTime As String
    Public Property ReportDaysSummary As Integer
    Public Property ReportPath As String
    Public Property ReportDetailed As Boolean
    ''' <summary>
    ''' Set at the daily report time and left True through failed attempts, so the report is retried
    ''' until it succeeds.
    ''' </summary>
    Private Property MustReport As Boolean
    Public Property IsSlave As Boolean
    Public Property MasterIp As String
    Public Property MasterPort As Integer
    Public Property SlaveToMasterInterval As Integer
    Public Property MasterTimeoutInterval As Integer
    Public Property LastMasterAccessTimeStamp As Date
    Public Property MasterInTimeout As Boolean = False
    Public Property SPL As EAMultimeter

    ''' <summary>
    ''' When set, it is the time from which the next firmware check is due; when Nothing, checks
    ''' happen on the hour.
    ''' </summary>
    Public Shared UpdStart As Nullable(Of Date)
    Public Property StopAndReboot As Boolean
    ''' <summary>
    ''' Counts second ticks between status posts to the master.
    ''' </summary>
    Private Entries As Integer = 0
    ' One client for every status post to the master, so its connections are reused.
    Private Shared ReadOnly MasterClient As New Net.Http.HttpClient()

    ''' <summary>
    ''' Only spaces are replaced, for example "Main Site" becomes "Main_Site"; other characters pass
    ''' through unchanged.
    ''' </summary>
    Public ReadOnly Property GetNameAsFile
        Get
            Return Setup.Name.Replace(" ", "_")
        End Get
    End Property

    Public Sub New(Inst As DataStore.Models.Installations)
        Setup = New InstallationSetup
        Setup.InstallationId = Inst.InstallationId
        Setup.Name = Inst.Name
        Setup.Power = Inst.Power
        ' A missing limit falls back to the contracted power, and this writes the default into the
        ' passed record itself.
        If Inst.LimitPower Is Nothing Then
            Inst.LimitPower = Inst.Power
        End If
        Setup.LimitPower = Inst.LimitPower
        Setup.MinFixedPower = Inst.MinFixedPower
        ' Enum.Parse throws if the stored text is not a CONNECTIONS name, which aborts
        ' construction.
        Setup.Connection = [Enum].Parse(GetType(IInstallation.CONNECTIONS), Inst.Connection)
        ' The record stores percentages, so 95 becomes 0.95.
        Setup.MaxPowerFactor = Inst.MaxPowerFactor / 100
        Setup.MinPowerFactor = Inst.MinPowerFactor / 100

        CPManager = New ChargePointsManager
        CPManager.Load(Setup.InstallationId)
        ' Channels 0 to 4 each get their own polling interval, based on how many charge points
        ' share that channel.
        For i As Integer = 0 To 4
            SetChargePointsPollingTime(i)
        Next

        For Each cp In CPManager.ChargePoints.Values
            Dim phase As IInstallation.PHASES = cp.Connectors(0).ConnectedToPhase
        Next

        ' The triphasic balancer is created whether or not any point needs it; the check after
        ' logging removes it again if it stays alone.
        Dim BalancerTri = New BalancerTriphasic(Setup.InstallationId, IInstallation.PHASES.TRIPHASIC)
        BalancerTri.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
        Balancers.Add(IInstallation.PHASES.TRIPHASIC, BalancerTri)

        SPL = New EAMultimeter()
        SPL.LoadMeters(Setup.InstallationId)

        For Each cp As ChargePoint In CPManager.ChargePoints.Values
            Dim phase As IInstallation.PHASES = cp.Connectors(0).ConnectedToPhase
            Select Case phase
                Case IInstallation.PHASES.PHASE1
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE1) Then
                        ' Each monophasic balancer is given the shared multimeter, and is created
                        ' lazily the first time its phase is seen.
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE1, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE1, BalancerMono)
                    End If
                    ' Points connected by OCPP cannot be balanced directly, so they go to the
                    ' unbalanceables manager instead of the balanced list.
                    If cp.IsConnectedByOCPP Then
                        Balancers(IInstallation.PHASES.PHASE1).UnbalanceablesMgr.Add(cp)
                    Else
                        Balancers(IInstallation.PHASES.PHASE1).BalancedPoints.Add(cp)
                    End If
                Case IInstallation.PHASES.PHASE2
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE2) Then
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE2, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE2, BalancerMono)
                    End If
                    If cp.IsConnectedByOCPP Then
                        Balancers(IInstallation.PHASES.PHASE2).UnbalanceablesMgr.Add(cp)
                    Else
                        Balancers(IInstallation.PHASES.PHASE2).BalancedPoints.Add(cp)
                    End If
                Case IInstallation.PHASES.PHASE3
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE3) Then
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE3, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE3, BalancerMono)
                    End If
                    If cp.IsConnectedByOCPP Then
                        Balancers(IInstallation.PHASES.PHASE3).UnbalanceablesMgr.Add(cp)
                    Else
                        Balancers(IInstallation.PHASES.PHASE3).BalancedPoints.Add(cp)
                    End If
                ' A three-phase point needs all three monophasic balancers to exist, but the point
                ' itself is managed by the triphasic balancer.
                Case IInstallation.PHASES.TRIPHASIC
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE1) Then
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE1, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE1, BalancerMono)
                    End If
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE2) Then
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE2, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE2, BalancerMono)
                    End If
                    If Not Balancers.ContainsKey(IInstallation.PHASES.PHASE3) Then
                        Dim BalancerMono = New BalancerMonophasic(Setup.InstallationId, IInstallation.PHASES.PHASE3, SPL)
                        BalancerMono.SetUnbalanceableManager(New UnbalanceablesManager(Setup.InstallationId))
                        Balancers.Add(IInstallation.PHASES.PHASE3, BalancerMono)
                    End If
                    If cp.IsConnectedByOCPP Then
                        Balancers(IInstallation.PHASES.TRIPHASIC).UnbalanceablesMgr.Add(cp)
                    Else
                        Balancers(IInstallation.PHASES.TRIPHASIC).BalancedPoints.Add(cp)
                    End If
                    ' PHASE1 is guaranteed to exist just above, so the triphasic balancer takes
                    ' over that balancer's meter.
                    Balancers(IInstallation.PHASES.TRIPHASIC).SPL = Balancers(IInstallation.PHASES.PHASE1).SPL
            End Select
        Next

        ' Every non-triphasic entry is cast to BalancerMonophasic, relying on the dictionary
        ' holding only those two kinds, and gets a back-reference to the triphasic parent.
        For Each bal In Balancers.Values
            If Not bal.Setup.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then
                BalancerTri.AddBalancerMonophasic(CType(bal, BalancerMonophasic))
                CType(bal, BalancerMonophasic).Triphasic = BalancerTri
            End If
        Next


        For Each b In Balancers
            Common.Log.Info($"Created Balancer on {b.Key.ToString} to manage {b.Value.BalancedPoints.Count} Charge Points")
        Next


        ' A count of 1 means no charge point used any phase, so only the triphasic balancer
        ' exists; it is stopped and the map emptied, leaving Start with nothing to update.
        If Balancers.Count = 1 Then
            BalancerTri.StopBalance()
            Balancers.Clear()
        End If

        ' The handlers are attached last, so clock events never see a half-built balancer map.
        AddHandler Clock.OnMinuteElapsed, AddressOf OnElapsedMinute
        AddHandler Clock.OnHourElapsed, AddressOf OnElapsedHour
        AddHandler Clock.OnSecondElapsed, AddressOf OnElapsedSecond
    End Sub

    ''' <summary>
    ''' Unbalanceable connectors are only logged here. The others go to their phase's balancer, and
    ''' the dictionary indexer throws KeyNotFoundException if no balancer exists for that phase.
    ''' </summary>
    Public Sub AddConnectorToBalancer(Con As Connector, IsUnbalanceable As Boolean)
        If IsUnbalanceable Then
            Common.Log.Info("-- Add connector to UNBALANCEABLES --")
        Else
            Common.Log.Info("-- Add connector to BALANCER --")
            Balancers(Con.ConnectedToPhase).AddConnector(Con)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors AddConnectorToBalancer: only balanceable connectors are removed from their phase's
    ''' balancer.
    ''' </summary>
    Public Sub RemoveConnectorFromBalancer(Con As Connector, IsUnbalanceable As Boolean)
        If Not IsUnbalanceable Then
            Balancers(Con.ConnectedToPhase).RemoveConnector(Con)
        End If
    End Sub

    ''' <summary>
    ''' Rebalances the connector's phase by raising a CHARGE_POINT_REMOVED event on that phase's
    ''' balancer.
    ''' </summary>
    Public Sub ForceBalancing(Con As Connector)
        Balancers(Con.ConnectedToPhase).DoBalance(Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT_REMOVED)
    End Sub


    ''' <summary>
    ''' Refreshes the timestamp that OnElapsedSecond compares against MasterTimeoutInterval, and
    ''' logs the end of a timeout only once, when leaving that state.
    ''' </summary>
    Public Sub MasterIsActive()
        Me.LastMasterAccessTimeStamp = DateTime.Now
        If MasterInTimeout Then
            Common.Log.Info($"Master Parameters Received. End of Master Timeout.")
        End If
        MasterInTimeout = False
    End Sub


    ''' <summary>
    ''' Worked example: 10 points on a channel give 1500 ms, which is raised to the 2500 ms floor,
    ''' while 20 points give 3000 ms. A channel with no points changes nothing.
    ''' </summary>
    Private Sub SetChargePointsPollingTime(Channel As Integer)
        Dim cps = CPManager.ChargePoints.Values.Where(Function(c) c.Setup.Channel = Channel).ToList
        Dim InstallationPolling As Integer
        If cps.Count > 0 Then
            InstallationPolling = cps.Count * 150
            If InstallationPolling < 2500 Then
                InstallationPolling = 2500
            End If
        End If

        For Each c In cps
            c.Setup.PollingInterval = InstallationPolling
        Next
    End Sub

    Protected Sub OnElapsedMinute()
        ' Static, so the retry countdown persists across minute ticks.
        Static ReportRetries As Integer
        If StopAndReboot Then
            Common.Log.Error("Rebooting Installation by any Charge Point Inactivity")
            If System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Linux) Then
                StopsAppAndReboot()
            End If
        Else
            If System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Linux) Then
                GetFirmwareUpdate()
            End If
            ' After a failed report, the next 15 minute ticks are skipped before the report is
            ' tried again. The firmware check above still runs on those ticks.
            If MustReport And ReportRetries > 0 Then
                ReportRetries -= 1
                Exit Sub
            End If

            Dim currtime As String = DateTime.Now.ToString("HH:mm")
            Dim rfile As String = ""
            ' The "HH:mm" text must match ReportDailyTime exactly, for example "02:30", so the
            ' report is triggered on only one minute per day.
            If currtime = ReportDailyTime Then
                MustReport = True
            End If
            ' The report covers the last ReportDaysSummary days up to now, written to a
            ' timestamped em*.csv file under ReportPath.
            If MustReport Then
                Try
                    rfile = IO.Path.Combine(ReportPath, $"em{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.csv")
                    IO.Directory.CreateDirectory(ReportPath)
                    If ReportDetailed Then
                        StatisticsManager.GenerateDetailedTransactions(rfile, DateTime.Now.AddDays(-ReportDaysSummary), DateTime.Now)
                    Else
                        StatisticsManager.GenerateTransactions(rfile, DateTime.Now.AddDays(-ReportDaysSummary), DateTime.Now)
                    End If
                    ' A failed upload to a configured host is retried like any other failure.
                    If Not StatisticsManager.Send(rfile) AndAlso StatisticsManager.Host <> "" Then Throw New Exception(StatisticsManager.TransactionResult.TransactionError)
                    MustReport = False
                    Common.Log.Info($"Report file {rfile} Generated")
                Catch ex As Exception
                    ' Failure starts a 15-minute backoff; MustReport stays True, so the attempt
                    ' repeats after it.
                    ReportRetries = 15
                    Common.Log.Error($"Error on generating and sending file {rfile}. Cause {ex.Message}")
                    Common.Log.Error(ex)
                Finally
                    ' The CSV is deleted whether the send succeeded or failed, so each attempt
                    ' regenerates it.
                    If IO.File.Exists(rfile) Then
                        IO.File.Delete(rfile)
                    End If
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hourly upkeep: purges stored data past the retention window and clears LoggerManager.
    ''' </summary>
    Protected Sub OnElapsedHour()
        CleanDB()
        LoggerManager.Clear()
    End Sub

    Public Sub GetFirmwareUpdate()
        Dim GetUpdate As Boolean = False
        ' A scheduled UpdStart is due once the current time reaches or passes it. Without one,
        ' checks happen only at minute 0 of each hour.
        If UpdStart.HasValue Then
            GetUpdate = DateDiff(DateInterval.Minute, UpdStart.Value, DateTime.Now) >= 0
        Else
            GetUpdate = DateTime.Now.Minute = 0
        End If
        If GetUpdate Then
            ' Cleared before downloading, so a scheduled time triggers a single attempt even if
            ' the download or validation fails.
            UpdStart = Nothing
            If LinuxManager.GetFTPFirmware() Then
                If LinuxManager.ValidateFirmware() Then
                    ' The channel of the first card manager is reset, followed by a 2-second
                    ' pause, before the system reboot and the application stop.
                    CardsManager.Managers(0).ResetChannel()
                    System.Threading.Tasks.Task.Delay(2000).Wait()
                    LinuxManager.Reboot()
                    Installation.lifeTime.StopApplication()
                End If
            End If
        End If
    End Sub

    Public Sub StopsAppAndReboot()
        CardsManager.Managers(0).ResetChannel()
        System.Threading.Tasks.Task.Delay(2000).Wait()  'Wait for some dampened actions
        LinuxManager.Reboot()
        Installation.lifeTime.StopApplication()
    End Sub

    Public Sub CleanDB()
        Dim mgr As New DataStore.Models.DbManteinance
        ' Removes stored data older than PersistenceDataDays days before now.
        mgr.ClearBefore(DateTime.Now.AddDays(-PersistenceDataDays))
    End Sub

    ''' <summary>
    ''' Forces a report run through the normal minute handler. This is skipped during a retry
    ''' backoff, and reboots instead if StopAndReboot is set.
    ''' </summary>
    Public Sub TestSFTP()
        MustReport = True
        OnElapsedMinute()
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it. Monophasic balancers update first, because the
    ''' triphasic one depends on them.
    ''' </summary>
    Public Async Sub Start()
        For Each bal In Balancers.Values
            If bal.Setup.ConnectedToPhase <> IInstallation.PHASES.TRIPHASIC Then
                Await bal.UpdatePower()
            End If
        Next

        For Each bal In Balancers.Values
            If bal.Setup.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then
                Await bal.UpdatePower()
            End If
        Next
        ' Starts the master timeout clock from now, so a slave is not flagged as timed out right
        ' at start.
        Me.LastMasterAccessTimeStamp = DateTime.Now
    End Sub

    Protected Async Sub OnElapsedSecond()
        ' Unsubscribes itself for good, so setting IsSlave or MasterIp later does not restart
        ' status reporting.
        If Not IsSlave OrElse MasterIp Is Nothing Then
            RemoveHandler Clock.OnSecondElapsed, AddressOf OnElapsedSecond
            Exit Sub
        End If

        ' Entering timeout happens once: the monophasic balancers fall back to minimum fixed power
        ' until MasterIsActive clears the flag.
        If DateDiff(DateInterval.Second, Me.LastMasterAccessTimeStamp, DateTime.Now) > MasterTimeoutInterval AndAlso Not Me.MasterInTimeout Then
            Me.MasterInTimeout = True
            For Each bal In Balancers.Values
                If Not bal.Setup.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then
                    CType(bal, BalancerMonophasic).SetMinFixedPower()
                End If
            Next
            Common.Log.Error("Master In Timeout")
        End If

        Entries += 1
        ' With SlaveToMasterInterval set to 5, a status post happens on every fifth second tick.
        If Entries >= SlaveToMasterInterval Then
            Entries = 0
        Else
            Exit Sub
        End If

        Try
            Using Ping As New Net.NetworkInformation.Ping
                ' A ping with a 500 ms timeout gates the HTTP post, so an unreachable master is
                ' logged without waiting on HTTP.
                If Ping.Send(MasterIp, 500).Status = Net.NetworkInformation.IPStatus.Success Then
                    Dim NPStatus As New MasterSlaveInterface.GalroroStatus
                    NPStatus.TotalPoints = 0
                    NPStatus.Ip = Setup.Ip
                    For Each cp In CPManager.ChargePoints.Values
                        For Each c In cp.Connectors
                            NPStatus.TotalPoints += 1
                            If c.IsCharging Then NPStatus.PointsOnCharge += 1
                        Next
                    Next
                    For Each bal In Balancers.Values
                        ' Keeps the monophasic balancer with the highest supplied power. For
                        ' example, a LimitPower of 30 and a BuildingPower of 12 grant 18.
                        If Not bal.Setup.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC AndAlso bal.RealSuppliedPower >= NPStatus.ConsumedPower Then
                            NPStatus.MaxPower = Setup.LimitPower
                            NPStatus.GrantedPower = NPStatus.MaxPower - bal.BuildingPower
                            NPStatus.ConsumedPower = bal.RealSuppliedPower
                        End If
                    Next
                    NPStatus.Status = MasterSlaveInterface.GalroroStatus.SLAVE_STATUS.RUNNING
                    Try
                        Dim Response As MasterSlaveInterface.NPResponse = Await New MasterSlaveInterface.RequestManager().PostJsonAsync(Of MasterSlaveInterface.NPResponse)(MasterClient, $"http://{MasterIp}:{MasterPort}/api/galrorostatus", NPStatus, False, "Bearer")
                        ' A Nothing response is treated as a timeout and recorded as a
                        ' no-communication error, while a Success of False is only logged.
                        If Response Is Nothing Then
                            Common.Log.Error($"Timeout on posting status to Master Electron Manager {MasterIp}.")
                            ErrorsManager.Add(MasterIp, UserError.ERROR_CODES.NO_COMMUNICATION_EMMASTER, UserError.ERROR_LEVELS.ERROR, Nothing)
                        ElseIf Not Response.Success Then
                            Common.Log.Error($"Error on posting status to Master Electron Manager {MasterIp}. Cause: {Response.Message}.")
                        End If
                    Catch ex As Exception
                        Common.Log.Error($"Timeout on posting status to Master Electron Manager {MasterIp}.")
                    End Try

                Else
                    Common.Log.Error($"Error accessing master Electron Manager at {MasterIp}")
                    ErrorsManager.Add(MasterIp, UserError.ERROR_CODES.NO_COMMUNICATION_EMMASTER, UserError.ERROR_LEVELS.ERROR, Nothing)
                End If
            End Using
        Catch ex As Exception
            Common.Log.Error($"Error accessing master Electron Manager at {MasterIp}")
        End Try

    End Sub

End Class
