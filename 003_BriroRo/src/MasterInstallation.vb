' Shares a site's power budget among networked slave stations once per clock tick. The constructor
' loads the setup, the slave list and an optional meter from the data store, and Start hooks the
' shared clock. Each tick first polls the meter, whose events set BuildingPower, and every
' MasterToSlaveInterval ticks the shares are recomputed. Slaves report through UpdateGalroroState,
' which refreshes their timestamp, and any slave silent longer than SlaveTimeoutInterval seconds
' is marked failed and held at its MinFixedPower. Shares are proportional to each slave's
' MaxPower, topped up one unit at a time from unused power, then posted to each slave that answers
' a ping.
Imports System.Threading
Imports MasterSlaveInterface
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Timers
Imports DataStore.Models
Imports Microsoft.AspNetCore.Http
Imports System.IO.Ports
Imports System.Threading.Tasks
Imports System.Net.NetworkInformation

Public Class MasterInstallation

    ''' <summary>
    ''' Power counted for each point that is not charging when deciding whether a slave already uses
    ''' its whole share.
    ''' </summary>
    Const MINIMAL_POINT_POWER As Integer = 7
    Public Property Setup As InstallationSetup
    Public Property GalroroSlaves As New List(Of GalroroSlave)
    Public Property PersistenceDataDays As Integer
    Public Property BuildingPower As Single
    Public Property AvailablePower As Single
    Public Property MaxBalanceablePower As Single
    Public Property BalanceablePower As Single
    Public Property SolarPower As Single
    Public Property MaxPowerAllPoints As Single
    Public Property TotalConsumedPower As Single
    Public Property TotalUnusedPower As Single
    ''' <summary>
    ''' Counted in clock ticks, compared against ScanNPEntries.
    ''' </summary>
    Public Property MasterToSlaveInterval As Integer
    ''' <summary>
    ''' Seconds of silence after which a slave is treated as failed.
    ''' </summary>
    Public Property SlaveTimeoutInterval As Integer
    Public Property SimulateBuildingPower As Boolean
    Public Property SPL As SPLMaster


    ''' <summary>
    ''' Ticks since the last balancing pass and since the last meter read.
    ''' </summary>
    Private ScanNPEntries As Integer = 0
    Private ScanSPLEntries As Integer = 0

    Public Sub New(ByVal Inst As DataStore.Models.Installations)

        Setup = New InstallationSetup()
        Setup.InstallationId = Inst.InstallationId
        Setup.Name = Inst.Name
        Setup.Power = Inst.Power
        ' With no limit stored, the limit is the full site power, as for a slave installation.
        If Inst.LimitPower Is Nothing Then
            Inst.LimitPower = Inst.Power
        End If
        Setup.LimitPower = Inst.LimitPower
        Setup.MinFixedPower = Inst.MinFixedPower
        ' Enum.Parse throws if the stored text names no CONNECTIONS member, and nothing here
        ' catches it.
        Setup.Connection = [Enum].Parse(GetType(IInstallation.CONNECTIONS), Inst.Connection)
        ' Stored as percentages and scaled to fractions, so 95 becomes 0.95.
        Setup.MaxPowerFactor = Inst.MaxPowerFactor / 100.0F
        Setup.MinPowerFactor = Inst.MinPowerFactor / 100.0F
        Log.Info("Load Master Installation Setup")
        Dim Db As New DataStore.Models.DbStore
        Dim npNets = Db.GetInstallationGalroros(Setup.InstallationId)

        For Each nc In npNets
            Dim ns = New GalroroSlave
            ns.Setup = nc
            ' Stamping the current time gives each slave a full timeout window before its first
            ' report is due.
            ns.LastStateTimeStamp = DateTime.Now
            ns.InTimeout = False
            GalroroSlaves.Add(ns)
        Next

        Log.Info("Load Slaves Electron Manager")

        ' If loading fails, the error is logged and SPL stays Nothing, which stops every later
        ' balancing pass.
        Try
            Dim EAs = Db.GetEnergyAnalyzersByType(Setup.InstallationId, IEnergyAnalyzer.MODELS.CUSTOM.ToString)
            Dim S = EAs.FirstOrDefault
            If S IsNot Nothing Then
                SPL = New SPLMaster(S)
                AddHandler SPL.OnPowerUpdated, AddressOf OnSPLPowerUpdated
                AddHandler SPL.OnError, AddressOf OnSPLError
            End If
        Catch ex As Exception
            Log.Error($"Error on loading SPL Device Setup. Cause:{ex.Message}")
        End Try

    End Sub

    Public Sub CleanDB()
        Dim Db As New DataStore.Models.DbManteinance
        ' Records older than PersistenceDataDays are removed, and a value of 0 puts the cutoff at
        ' the present moment.
        Dim t = DateTime.Now.AddDays(-PersistenceDataDays)
        Db.ClearBefore(t)
    End Sub

    ''' <summary>
    ''' Aggiornamento dello stato di una stazione EM da parte della stazione EM stessa
    ''' </summary>
    Public Function UpdateGalroroState(ByVal State As MasterSlaveInterface.GalroroStatus) As Boolean
        ' Slaves are matched by IP; a report from an unknown IP is dropped, and the caller gets
        ' False.
        Dim r = GalroroSlaves.Where(Function(n) n.Setup.Ip = State.Ip).FirstOrDefault
        If r IsNot Nothing Then
            Log.Info($"----- GET STATUS FROM {r.Setup.Ip} -----")
            Log.Info($"EM Nominal: {State.MaxPower} A")
            Log.Info($"EM Granted: {State.GrantedPower} A")
            Log.Info($"EM Consumed: {State.ConsumedPower} A")
            r.LastStateTimeStamp = DateTime.Now
            r.InTimeout = False
            r.UpdateState(State)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Start()
        AddHandler Clock.OnSecondElapsed, AddressOf OnSecondElapsed
    End Sub

    Private Sub OnSPLError(Sender As Object, [Error] As String)
    End Sub

    Private Sub OnSPLPowerUpdated(Sender As Object, Value As Integer)
        ' The new value is used by the next balancing pass and in the logs.
        BuildingPower = Value
    End Sub

    ''' <summary>
    ''' Main Business Logic Methode
    ''' </summary>
    Protected Async Sub OnSecondElapsed()
        ' The meter is polled before balancing within the same tick.
        Await ScanSPL()
        Await ScanGalroros()
    End Sub

    Private Async Function ScanGalroros() As Task
        ' Without a connected meter, the tick counter does not advance and no shares are sent.
        If SPL Is Nothing OrElse Not SPL.IsConnected Then Exit Function
        ScanNPEntries += 1
        ' With an interval of 5, balancing runs on every fifth tick.
        If ScanNPEntries >= MasterToSlaveInterval Then

            ScanNPEntries = 0

            ' With Power 100, Solar 20 and building load 70, BalanceablePower is 50 before the
            ' timeout deductions.
            AvailablePower = Setup.Power + SolarPower
            MaxBalanceablePower = Setup.LimitPower
            BalanceablePower = AvailablePower - BuildingPower

            MaxPowerAllPoints = 0
            For Each np In GalroroSlaves
                ' A silent slave has its state zeroed and is granted its MinFixedPower, which is
                ' deducted from the pool; its MaxPower stays out of the proportional total, and
                ' the error is raised again on each pass.
                If DateAndTime.DateDiff(DateInterval.Second, np.LastStateTimeStamp, DateTime.Now) > SlaveTimeoutInterval Then
                    np.InTimeout = True
                    np.State.TotalPoints = 0
                    np.State.ConsumedPower = 0
                    np.State.GrantedPower = np.Setup.MinFixedPower

                    np.SetState(MasterSlaveInterface.GalroroStatus.SLAVE_STATUS.FAILED)
                    ErrorsManager.Add(np.Setup.Ip, UserError.ERROR_CODES.NO_COMMUNICATION_EMSLAVE, UserError.ERROR_LEVELS.ERROR, Nothing)
                    BalanceablePower = BalanceablePower - np.Setup.MinFixedPower
                Else
                    MaxPowerAllPoints += np.Setup.MaxPower
                End If
            Next
            ' The pool is clamped to the range 0 to LimitPower.
            If BalanceablePower < 0 Then BalanceablePower = 0
            If BalanceablePower > MaxBalanceablePower Then BalanceablePower = MaxBalanceablePower

            ' A zero limit only publishes status, and no parameters are sent.
            If MaxBalanceablePower = 0 Then

                Await RTNotifier.PublishMasterInstallationStatus(Me)

            Else

                TotalConsumedPower = 0
                For Each np In GalroroSlaves
                    np.Parameters.Ip = np.Setup.Ip
                    ' Only slaves that report points add to the consumption total.
                    If np.State.TotalPoints > 0 Then
                        TotalConsumedPower += np.State.ConsumedPower
                    End If
                Next

                Dim NPOnChargeList As New List(Of GalroroSlave)
                TotalUnusedPower = 0
                For Each np In GalroroSlaves
                    ' A silent station gets only the MinFixedPower reserved for it above.
                    If np.InTimeout Then np.Parameters.NominalPower = np.Setup.MinFixedPower : np.Parameters.UnusedPower = 0 : Continue For
                    ' Share is proportional to MaxPower; a slave with MaxPower 32 out of a total
                    ' of 64 gets 25 when the pool is 50.
                    Dim nomP As Single = np.Setup.MaxPower / MaxPowerAllPoints * BalanceablePower
                    If nomP > np.Setup.MaxPower Then nomP = np.Setup.MaxPower             'Limito la tensione alla sua max nominale'
                    ' Demand is consumption plus 7 for each idle point: consumed 10 with 3 points,
                    ' 1 charging, gives 10 + 14 = 24.
                    Dim consp As Single = np.State.ConsumedPower + MINIMAL_POINT_POWER * (np.State.TotalPoints - np.State.PointsOnCharge)
                    ' A slave whose demand reaches its share is capped at the share and listed as
                    ' on charge.
                    If consp >= nomP Then
                        consp = nomP
                        NPOnChargeList.Add(np)
                    End If
                    ' With share 25 and demand 24, UnusedPower is 1 and NominalPower is 24, so
                    ' NominalPower always ends equal to the capped demand.
                    np.Parameters.UnusedPower = nomP - consp                    'Determino la potenza non in uso
                    TotalUnusedPower += np.Parameters.UnusedPower               'Sommo le potenze non in uso
                    np.Parameters.NominalPower = nomP - np.Parameters.UnusedPower
                Next

                Dim bFound As Boolean = True

                ' Round robin: each on-charge slave below its MaxPower takes one unit per round,
                ' until the pool is empty or no slave can take more.
                While TotalUnusedPower > 0 And bFound

                    bFound = False
                    For Each np In NPOnChargeList
                        If TotalUnusedPower > 0 And np.Parameters.NominalPower < np.Setup.MaxPower Then np.Parameters.NominalPower += 1 : TotalUnusedPower -= 1 : bFound = True
                    Next

                End While

                ' The flag is reset so that the second round-robin pass runs.
                bFound = True
                ' Other stations, silent ones aside, get only what the on-charge stations could not absorb.
                While TotalUnusedPower > 0 And bFound

                    bFound = False
                    For Each np In GalroroSlaves
                        If Not NPOnChargeList.Contains(np) AndAlso Not np.InTimeout Then
                            If TotalUnusedPower > 0 And np.Parameters.NominalPower < np.Setup.MaxPower Then np.Parameters.NominalPower += 1 : TotalUnusedPower -= 1 : bFound = True
                        End If
                    Next

                End While

                'Invio dei parametri ad ogni galroro'
                Await SendParametersToGalroros()

                If RTNotifier IsNot Nothing Then Await RTNotifier.PublishMasterInstallationStatus(Me)

            End If

        End If

    End Function

    ' One client for every parameters post to the slaves, so its connections are reused.
    Private Shared ReadOnly SlavesClient As New HttpClient()

    Private Async Function SendParametersToGalroros() As Task(Of Boolean)

        Dim reqs As New List(Of Task(Of MasterSlaveInterface.NPResponse))
        Dim reqSlaves As New List(Of GalroroSlave)
        Dim mng = New MasterSlaveInterface.RequestManager()
        For Each np In GalroroSlaves
            Try
                ' A 500 ms synchronous ping gates each post; an unreachable slave gets an error
                ' and no post, and any exception silently skips that slave.
                Dim pingSender As Ping = New Ping()
                Dim reply As PingReply = pingSender.Send(np.Setup.Ip, 500)
                pingSender.Dispose()
                If reply.Status = IPStatus.Success Then
                    ' Posts run concurrently, and reqSlaves is filled in the same order, so index
                    ' inx pairs each response with its slave.
                    reqs.Add(mng.PostJsonAsync(Of MasterSlaveInterface.NPResponse)(SlavesClient, $"http://{np.Setup.Ip}:{np.Setup.Port}/api/galroroparameters", np.Parameters, False, "Bearer"))
                    reqSlaves.Add(np)
                    Log.Info($"----- SEND PARAMETERS TO {np.Setup.Ip} -----")
                    Log.Info($"Master Building: {BuildingPower} A")
                    Log.Info($"Granted to EM: {np.Parameters.NominalPower} A")
                    Log.Info($"Unused Power: {np.Parameters.UnusedPower} A")
                    Log.Info("")
                Else
                    ErrorsManager.Add(np.Setup.Ip, UserError.ERROR_CODES.NO_COMMUNICATION_EMSLAVE, UserError.ERROR_LEVELS.ERROR, Nothing)
                End If
            Catch ex As Exception
            End Try
        Next

        Await Task.WhenAll(reqs)
        Dim inx As Integer = 0
        For Each req In reqs
            Dim res = req.Result
            ' A Nothing result is treated as a timeout and marks the slave failed; a reply with
            ' Success False is only logged.
            If res Is Nothing Then
                Log.Error($"Timeout on posting parameters to Galroro {reqSlaves(inx).Setup.Ip}.")
                reqSlaves(inx).SetState(MasterSlaveInterface.GalroroStatus.SLAVE_STATUS.FAILED)
                ErrorsManager.Add(reqSlaves(inx).Setup.Ip, UserError.ERROR_CODES.NO_COMMUNICATION_EMSLAVE, UserError.ERROR_LEVELS.ERROR, Nothing)
            Else
                If Not res.Success Then
                    Log.Error($"Error on posting parameters to Slave Electron Manager. Cause {res.Message}.")
                End If
            End If
            inx += 1
        Next

        ' The result is True whatever happened to the posts.
        Return True

    End Function

    Private Async Function ScanSPL() As Task

        If SPL IsNot Nothing Then

            ScanSPLEntries += 1
            ' PollingInterval is in milliseconds against one-second ticks, so 3000 reads the meter
            ' on every third tick.
            If ScanSPLEntries * 1000 < SPL.Setup.PollingInterval Then Exit Function
            ScanSPLEntries = 0

            ' A failed read publishes the current status and logs the meter's error text.
            If Not SPL.ReadSPL Then
                If RTNotifier IsNot Nothing Then Await RTNotifier.PublishMasterInstallationStatus(Me)
                Log.Error(SPL.Error)
            End If
        End If

    End Function

End Class
