Public MustInherit Class Balancer
    Public Const MINUTE = 60
    Public Const BALANCE_DELAY_ON_INOUT_CHARGER = 5

    Public Property Setup As BalancerSetup
    Public Property SolarPower As Single
    Public Property BuildingPower As Single
    Public Property AvailablePower As Single
    Public Property BalanceablePower As Single
    Public Property MaxBalanceablePower As Single
    Public Property UnbalanceablesAvailablePower As Single
    Public Property RealSuppliedPower As Single
    Public Property GrantedPower As Single
    Public Property UnmanagedPower As Single
    Public Property InstallationSuppliedPower As Single
    Public Property ChargingConnectors As Integer
    Public Property ChargingConnectorsSchuko As Integer
    Public Property TotalConnectors As Integer
    Public Property MinimalCPSPower As Single
    Public Overridable Property CanBalance As Boolean = False
    Public Property BalancedPoints As New List(Of ChargePoint)
    Public Property TokenizerPower As Single
    Public Property TokenizerMinimalCPSPower As Single
    Public Property UnbalanceablesMgr As UnbalanceablesManager
    Public Property IsBalancing As Boolean
    Public Property MustUpdateProfilesSeconds As Integer
    Public SPL As EAMultimeter

    Protected Property TokenizedConnectors As New List(Of Connector)
    Protected Property TokensEnabled As Boolean
    Protected Property TokenItemsPerGroup As Integer
    Protected Property TokenToggleCycle As Integer
    Protected Property StartTokenIndex As Integer
    Protected Property GlobalMinCurrentSetpoint As Integer?
    Protected Property GlobalMaxCurrentSetpoint As Integer?
    Protected ReadOnly Property MyInstall As Installation
        Get
            ' Requires Setup to be assigned and its installation registered in
            ' InstallationsManager.
            Return InstallationsManager.Installations(Setup.InstallationId)
        End Get
    End Property

    Protected Property ResetCycle As Integer
    Protected Property PollingCycle As Integer
    Protected Property ResynchroCycle As Integer
    Public Enum POWER_CHANGE_EVENTS
        CHARGE_POINT
        BUILDING
        SINCHRONIZE
        POLLING
        TRIPHASIC
        CHARGE_POINT_ADDED
        CHARGE_POINT_REMOVED
    End Enum

    Public MustOverride Function UpdateProfiles() As Boolean
    Public MustOverride Function UpdatePower() As Task(Of Boolean)
    Public MustOverride Function AddConnector(Conn As Connector) As Boolean
    Public MustOverride Function RemoveConnector(Conn As Connector) As Boolean
    Public MustOverride Sub DoBalance([Event] As POWER_CHANGE_EVENTS)
    Public MustOverride Sub ForceCanBalance(State As Boolean)
    Public MustOverride Sub ForceBuildingPower(Value As Single)
    Public MustOverride Sub ForceToggleTokenGroup()
    Public MustOverride Sub ForcePolling()

    Public Sub New()

        ' Carga los parámetros de seguridad o uso por posible mala operación
        Dim db As DataStore.Models.DbStore

        db = New DataStore.Models.DbStore

        ' Obtiene el SetPoint mínimo que se autoriza a los conectores para ser evitar las paradas por
        ' diferencias en los decodificadores de corriente
        GlobalMinCurrentSetpoint = db.GetConnectorsMinCurrentSetPoint()
        ' Used when the store returns no value.
        If Not GlobalMinCurrentSetpoint.HasValue Then
            GlobalMinCurrentSetpoint = 7
        End If

        ' Obtiene el SetPoint máximo que una señal de TAR fija para el conector.
        GlobalMaxCurrentSetpoint = db.GetConnectorsMaxCurrentSetPoint()
        If Not GlobalMaxCurrentSetpoint.HasValue Then
            GlobalMaxCurrentSetpoint = 32
        End If

        ' Inicializa los ciclos de control
        ResetCycle = BalancerTunning.ResetCycleMinutes * MINUTE
        PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE
        ' Not multiplied by MINUTE. This counts polling cycles, not seconds, because it is
        ' decremented once per polling cycle.
        ResynchroCycle = BalancerTunning.ResyncroCycleMinutes

    End Sub

    Public Sub SetUnbalanceableManager(UnbalanceablesMgr As UnbalanceablesManager)
        Me.UnbalanceablesMgr = UnbalanceablesMgr
        ' Each call adds another subscription; handlers from earlier calls stay attached.
        AddHandler UnbalanceablesMgr.OnUnbalanceableUpdated, AddressOf OnUnbalanceableUpdated
    End Sub

    Public Function MustTokenize() As Boolean
        ' True when the pooled power cannot give every charger its minimum at once.
        If (TokenizerPower < TokenizerMinimalCPSPower) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub StartTokenizer()
        ' Activa el algoritmo de Tokenizer para este Balance
        TokensEnabled = True
        TokenizedConnectors.Clear()
        For Each Cp In BalancedPoints
            For Each Conn In Cp.Connectors
                If (Conn.IsCharging) Then
                    ' Every charging connector starts without a token and with zero pilot
                    ' power; only the group below gets its minimum setpoint.
                    Conn.HasToken = False
                    Conn.EnergyBucket.PilotPower = 0
                    TokenizedConnectors.Add(Conn)
                End If
            Next
        Next
        If (TokenizedConnectors.Count > 0) Then
            ' Determina el número de cargadores que soportaría el excedente disponible mínimo para el CPS por cargador
            ' si sólo se otorga intensidad mínima a cada uno, y la distribución ocupará todo el excedente
            TokenItemsPerGroup = Int(TokenizerPower / (TokenizerMinimalCPSPower / TokenizedConnectors.Count))

            ' Inicializa los Tokens. El orden de los token lo determina la propia lista BalancedConnectors que está ordenada
            ' desc. por prioridad. Se empieza por cargadores que tienen más prioridad
            For i = 0 To TokenItemsPerGroup - 1
                ' Tokens go to the first entries, so the order of BalancedPoints and their
                ' connectors decides who charges first.
                TokenizedConnectors(i).HasToken = True
                TokenizedConnectors(i).EnergyBucket.PilotPower = TokenizedConnectors(i).Setup.MinCurrentSetPoint
            Next

            ' Prepara el contador de ciclos para el tokenizer
            StartTokenIndex = 0
            TokenToggleCycle = BalancerTunning.TokenCycleMinutes * MINUTE
            Log.Trace($"TOKENIZER: Balance enabled tokenizer with {TokenItemsPerGroup} Items per Group")

        End If

    End Sub

    Public Sub StopTokenizer()
        ' Si el tokenizer está activo lo desactiva
        If (TokensEnabled) Then
            TokensEnabled = False
            For Each Cp In BalancedPoints
                For Each Conn In Cp.Connectors
                    If (Conn.IsCharging) Then
                        Conn.HasToken = False
                        Conn.EnergyBucket.PilotPower = Conn.Setup.MinCurrentSetPoint
                    End If
                Next
            Next
            TokenizedConnectors.Clear()
        End If
    End Sub

    Public Sub ToggleTokenGroup()
        Dim Item As Integer

        ' Saca los Tokens
        For i = 0 To TokenizedConnectors.Count - 1
            TokenizedConnectors(i).HasToken = False
            TokenizedConnectors(i).EnergyBucket.PilotPower = 0
        Next

        ' Mueve el cursor para los grupos con Tokens
        StartTokenIndex += 1

        ' Si se pasa por el final de la lista de dispositivos, hay que girar a 0
        If StartTokenIndex = TokenizedConnectors.Count Then
            StartTokenIndex = 0
        End If

        ' Asigna los Tokens.
        Item = StartTokenIndex
        ' The group wraps past the end. With 5 connectors, 2 per group and start index 4,
        ' connectors 4 and 0 get tokens.
        For i = 0 To TokenItemsPerGroup - 1
            TokenizedConnectors(Item).HasToken = True
            TokenizedConnectors(Item).EnergyBucket.PilotPower = TokenizedConnectors(Item).Setup.MinCurrentSetPoint

            ' Asigna los token para el siguiente item. Si está al final de la cadena continua por el principio
            Item += 1
            If (Item = TokenizedConnectors.Count) Then
                Item = 0
            End If

        Next
        Log.Trace($"TOKENIZER: Balance Toggles Token Group")
        ' Pushes the new token assignment to the chargers straight away instead of waiting for
        ' a balance.
        UpdateProfiles()
    End Sub


    Public Function TokenConditionsHasChanged() As Boolean

        'Si el tokenizer está activo verifica si han cambiado las condiciones para tokenizar
        ' Se establece un mínimo de cargadores asignados con Tokens: TokenItemsPerGroup
        ' si se cumple la condición fuerza a que se vuelva a analizar la situación

        If TokenizedConnectors.Count > 0 Then

            ' A charger starting or stopping changes the list the tokens rotate over, so the
            ' tokenizer must be rebuilt.
            If ChargingConnectors <> TokenizedConnectors.Count Then
                Return True
            End If

            ' Same formula as in StartTokenizer; both must stay identical or this check will
            ' report a change on every call.
            If CInt(Int(TokenizerPower / (TokenizerMinimalCPSPower / TokenizedConnectors.Count))) <> TokenItemsPerGroup Then
                Return True
            End If
        End If

        Return False

    End Function

    Protected Sub OnElapsedSecond()

        ' Cuando es trifásica, permite lanzar un balanceo cada ciclo de polling
        If Setup.ConnectedToPhase = IInstallation.PHASES.TRIPHASIC Then

            ' Genera la secuencia de polling para volver a balancear
            If Me.ResetCycle > 0 Then
                Me.ResetCycle -= 1
                If Me.ResetCycle = 0 Then
                    If Not CanBalance Then
                        Log.Info($"Balancer from {MyInstall.Setup.Name} Is enabled (Reset Cycle Finished)")
                        ' Ha finalizado la espera, forza un balanceo y activa el sistema
                        CanBalance = True
                        DoBalance(Balancer.POWER_CHANGE_EVENTS.SINCHRONIZE)
                    End If
                End If
            End If

            If CanBalance Then

                ' Polling is only counted while balancing is enabled. Every
                ' ResyncroCycleMinutes-th poll runs a full SINCHRONIZE instead of POLLING.
                PollingCycle -= 1
                If PollingCycle = 0 Then
                    PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE

                    ' pasado mucho tiempo transcurrido entre sleeps. Resincroniza el sistema
                    ResynchroCycle -= 1
                    If ResynchroCycle = 0 Then
                        ResynchroCycle = BalancerTunning.ResyncroCycleMinutes
                        DoBalance(POWER_CHANGE_EVENTS.SINCHRONIZE)
                    Else
                        ' Lanza el balanceo
                        DoBalance(POWER_CHANGE_EVENTS.POLLING)
                    End If
                End If
            End If

        End If

        ' Comprueba si el sistema de tokenizer está activo y debe rotar sus grupos
        If TokensEnabled AndAlso TokenToggleCycle > 0 Then
            TokenToggleCycle -= 1
            If TokenToggleCycle = 0 Then
                TokenToggleCycle = BalancerTunning.TokenCycleMinutes * MINUTE
                ToggleTokenGroup()
            End If
        End If


        ' Comprueba si hay pendiente alguna actualización de perfiles
        If MustUpdateProfilesSeconds > 0 Then
            MustUpdateProfilesSeconds -= 1
            If MustUpdateProfilesSeconds = 0 Then

                ' Profiles are not sent during a balance; the update is retried two calls
                ' later.
                If Not IsBalancing Then
                    ' Ha expirado el tiempo de espera, manda la actualización de perfiles
                    UpdateProfiles()
                    ' Restarts the polling countdown so a poll does not follow right after
                    ' this update.
                    PollingCycle = BalancerTunning.PollingCycleMinutes * MINUTE
                Else
                    ' Vuelve a reintentar
                    MustUpdateProfilesSeconds = 2
                End If

            End If
        End If

    End Sub

    Public Sub GenerateReport()
        Dim mStream As System.IO.FileStream
        Dim mWriter As System.IO.StreamWriter
        ' Static locals keep their values between calls on this instance. The header is
        ' therefore written on this instance's first report, even if the file already has
        ' lines.
        Static wCounter As Integer
        Static mFirst As Boolean

        If BalancerTunning.GenerateReport Then

            wCounter += 1

            ' The file name depends only on the phase, so balancers with the same phase append
            ' to the same file.
            mStream = New IO.FileStream(IO.Path.Combine(AppContext.BaseDirectory, $"Report{Setup.ConnectedToPhase}.csv"), IO.FileMode.Append)
            mWriter = New IO.StreamWriter(mStream)
            If Not mFirst Then
                mWriter.WriteLine("Time;Sample;Available;Unmanaged;Building;Balanceable;Granted;")
                mFirst = True
            End If
            mWriter.Write($"{Date.Now.ToString("HH:mm:ss")};{wCounter};{AvailablePower};{UnmanagedPower};{BuildingPower};{BalanceablePower};{GrantedPower};")
            ' Each connector adds three columns, so row width varies with the connector count
            ' while the header names only the fixed columns.
            For Each Point In BalancedPoints
                For Each conn In Point.Connectors
                    mWriter.Write($"{conn.Setup.BoxId}/{conn.Setup.ConnectorId};{conn.EnergyBucket.PilotPower};{conn.EnergyBucket.ConsumedPower};")
                Next
            Next
            mWriter.WriteLine("")
            mWriter.Close()
        End If
    End Sub

    Public Sub OnUnbalanceableUpdated(Sender As Object, Conn As Connector)
        Me.DoBalance(Balancer.POWER_CHANGE_EVENTS.CHARGE_POINT)
    End Sub

End Class
