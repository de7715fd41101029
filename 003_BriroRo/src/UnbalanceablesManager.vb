''' <summary>
''' Shares a power budget among charge points whose power is set per box, keyed by BoxId. Add
''' registers a point, its PilotControl entry and its connector status handlers. The per-second
''' clock handler counts how long each box charges, DoBalance uses that count to choose which boxes
''' get power, and Power sums what the group draws.
''' </summary>
Public Class UnbalanceablesManager
    Public Property UnbalanceablePoints As List(Of ChargePoint) = New List(Of ChargePoint)
    Public Property PilotControl As Dictionary(Of String, UnbalanceablePilotControl) = New Dictionary(Of String, UnbalanceablePilotControl)
    Public Property InstallationId As Integer
    Protected ReadOnly Property MyInstall As Installation
        Get
            Return InstallationsManager.Installations(InstallationId)
        End Get
    End Property
    Public Sub New(InstallationId As Integer)
        Me.InstallationId = InstallationId
        AddHandler Clock.OnSecondElapsed, AddressOf OnClockSecondElapsed
        AddHandler Clock.OnMinuteElapsed, AddressOf OnClockMinuteElapsed
    End Sub

    Public Event OnUnbalanceableUpdated(ByVal Sender As Object, Conn As Connector)

    Public Function Add(Cp As ChargePoint) As Boolean
        UnbalanceablePoints.Add(Cp)
        ' A second point with the same BoxId makes Dictionary.Add throw, after that point has
        ' already joined UnbalanceablePoints.
        PilotControl.Add(Cp.Setup.BoxId, New UnbalanceablePilotControl(Cp.Setup.BoxId))
        For Each Conn As Connector In Cp.Connectors
            AddHandler Conn.OnStatusChanges, AddressOf OnConnectorStatusChanges
        Next
        Return True
    End Function

    ''' <summary>
    ''' Every disconnected connector adds its MinCurrentSetPoint, while a box's PilotPower is added
    ''' once, at its first charging connector. For example, a box at PilotPower 16 with two charging
    ''' connectors, plus a disconnected connector at 6, gives 22.
    ''' </summary>
    Public Function Power() As Integer
        Dim Total As Integer = 0
        Dim BoxCounted As New List(Of String)
        For Each Cp As ChargePoint In UnbalanceablePoints
            For Each Conn As Connector In Cp.Connectors
                If Conn.IsOCPPChargepointDisconnected Then
                    Total += Conn.Setup.MinCurrentSetPoint
                ElseIf Not BoxCounted.Contains(Cp.Setup.BoxId) Then
                    If Conn.Status = ToolTypes.CURRENT_STATUS.Charging Then
                        Total += PilotControl(Cp.Setup.BoxId).PilotPower
                        BoxCounted.Add(Cp.Setup.BoxId)
                    End If
                End If
            Next
        Next
        Return Total
    End Function

    ''' <summary>
    ''' First reserves MinCurrentSetPoint for each disconnected connector, clamped at 0, then serves
    ''' boxes from least to most ChargingTime, each taking its full MaxBoxCurrent or 0. For example,
    ''' budget 40, one disconnected connector at 6, and boxes of 16 with times 10, 50 and 20 leave
    ''' 34; the boxes at 10 and 20 get 16 each, and the box at 50 gets 0.
    ''' </summary>
    Public Function DoBalance(UnbalanceablePower As Integer)
        Dim BoxCounted As New List(Of String)
        For Each Cp As ChargePoint In UnbalanceablePoints
            For Each Conn As Connector In Cp.Connectors
                If Conn.IsOCPPChargepointDisconnected Then
                    UnbalanceablePower -= Conn.Setup.MinCurrentSetPoint
                    If UnbalanceablePower < 0 Then
                        UnbalanceablePower = 0
                    End If
                End If
            Next
        Next

        Dim Cps = PilotControl.Values.OrderBy(Function(p) p.ChargingTime).ToList()

        For Each P In Cps
            Dim Cp As ChargePoint = MyInstall.CPManager.ChargePoints(P.BoxId)
            For Each Conn As Connector In Cp.Connectors
                If Not Conn.IsOCPPChargepointDisconnected Then
                    If Not BoxCounted.Contains(Cp.Setup.BoxId) Then

                        If Conn.Status = ToolTypes.CURRENT_STATUS.Charging Then

                            If UnbalanceablePower >= Cp.Setup.MaxBoxCurrent Then
                                PilotControl(Cp.Setup.BoxId).PilotPower = Cp.Setup.MaxBoxCurrent
                                UnbalanceablePower -= Cp.Setup.MaxBoxCurrent
                                If UnbalanceablePower < 0 Then
                                    UnbalanceablePower = 0
                                End If
                            Else
                                ' A box that does not fit gets 0 and leaves the remainder for
                                ' later boxes with a smaller MaxBoxCurrent.
                                PilotControl(Cp.Setup.BoxId).PilotPower = 0
                            End If

                            BoxCounted.Add(Cp.Setup.BoxId)
                        Else
                            ' This does not mark the box as counted, so a later charging connector
                            ' on the same box can still be given power.
                            PilotControl(Cp.Setup.BoxId).PilotPower = 0
                        End If
                    End If
                End If
            Next
        Next

        Return True
    End Function

    Public Sub OnConnectorStatusChanges(ByVal Sender As Object)
        Dim conn As Connector = Sender
        Select Case conn.Status
            Case ToolTypes.CURRENT_STATUS.Charging
                conn.IsCharging = True
            Case Else
                conn.IsCharging = False
        End Select

        RaiseEvent OnUnbalanceableUpdated(Me, Sender)
    End Sub

    Private Sub OnClockMinuteElapsed()
    End Sub

    ''' <summary>
    ''' Counts seconds for boxes that are charging with PilotPower above 0. A charging box held at 0
    ''' keeps its count, and a box with no charging connector is reset to 0.
    ''' </summary>
    Private Sub OnClockSecondElapsed()
        Dim BoxCounted As New List(Of String)
        For Each Cp As ChargePoint In UnbalanceablePoints
            For Each Conn As Connector In Cp.Connectors
                If Not BoxCounted.Contains(Cp.Setup.BoxId) Then
                    If Conn.Status = ToolTypes.CURRENT_STATUS.Charging Then
                        If Me.PilotControl(Cp.Setup.BoxId).PilotPower > 0 Then
                            PilotControl(Cp.Setup.BoxId).ChargingTime += 1
                        End If
                        BoxCounted.Add(Cp.Setup.BoxId)
                    End If
                End If
            Next
        Next
        For Each Cp As ChargePoint In UnbalanceablePoints
            If Not BoxCounted.Contains(Cp.Setup.BoxId) Then
                PilotControl(Cp.Setup.BoxId).ChargingTime = 0
            End If
        Next

    End Sub

End Class
