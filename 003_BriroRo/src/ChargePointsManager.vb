Imports DataStore
Imports DataStore.Models

''' --------------------------------------------------------------------------------------------------------------------------------
''' <summary>
''' Manage the collection of ChargePoints
''' </summary>
''' <remarks>
''' </remarks>
''' --------------------------------------------------------------------------------------------------------------------------------
Public Class ChargePointsManager

    ''' <summary>
    ''' Keyed by the BoxId from each point's setup.
    ''' </summary>
    Property ChargePoints As New Dictionary(Of String, ChargePoint)

    ''' --------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Load all ChargePoints assigned to an Installation
    ''' </summary>
    ''' <remarks>
    '''
    ''' </remarks>
    ''' --------------------------------------------------------------------------------------------------------------------------------
    Public Function Load(InstallationId As Integer)

        Dim ds As New DbStore
        Dim UsedAddresses As New List(Of Integer)
        Dim Points As List(Of Points) = ds.GetInstallationChargePoints(InstallationId)
        For Each p As Points In Points
            Dim cp As New ChargePoint(p)
            ' Dictionary.Add throws on a repeated BoxId, ending the load partway with earlier
            ' points still registered.
            ChargePoints.Add(cp.Setup.BoxId, cp)
            ' An address of zero or less skips the duplicate check entirely.
            If cp.Setup.Address > 0 Then
                ' A repeated address only raises a warning, and the point is still loaded. Each
                ' later repeat of the same address warns again.
                If UsedAddresses.Contains(cp.Setup.Address) Then
                    ErrorsManager.Add("ChargePoints", UserError.ERROR_CODES.DUPLICATE_RS485_ADDRESS, UserError.ERROR_LEVELS.WARNING, $"Address {cp.Setup.Address}")
                Else
                    UsedAddresses.Add(cp.Setup.Address)
                End If
            End If
        Next
        ' The count is of database rows, which matches the loaded points only if no Add threw.
        Common.Log.Info($"{Points.Count} Charge Points Loaded.")

        ' Always True. Failures surface only as exceptions or warnings.
        Return True

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Reset an specific Charge Point
    ''' </summary>
    ''' <param name="BoxId">Charge Point Identifier</param>
    ''' <remarks>
    ''' Get an specific Charge Point instance from ChargePoints
    ''' </remarks>
    ''' --------------------------------------------------------------------------------------------------------------------------------
    Public Function Reset(BoxId As String, Type As CPReset.ResetRequest.RESET_TYPE) As Boolean

        ' An unknown BoxId is logged and returns False instead of throwing.
        If ChargePoints.ContainsKey(BoxId) Then
            ChargePoints.Item(BoxId).CmdReset(Type)

            Return True
        Else
            Common.Log.Error($"Command RESET not processed. The charge point {BoxId} does not exists.")
            Return False
        End If

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Connect into Central Management System an specific Charge Point
    ''' </summary>
    ''' <param name="BoxId">Charge Point Identifier</param>
    ''' <remarks>
    ''' Get an specific Charge Point instance from ChargePoints and issue a CONNECT command
    ''' </remarks>
    ''' --------------------------------------------------------------------------------------------------------------------------------
    Public Function Connect(BoxId As String) As Boolean

        ' As with Reset, an unknown BoxId returns False and issues no command.
        If ChargePoints.ContainsKey(BoxId) Then
            ChargePoints.Item(BoxId).OCPPProviderConnect()
            Return True
        Else
            Common.Log.Error($"Command CONNECT not processed. The charge point {BoxId} does not exists.")
            Return False
        End If

    End Function


End Class
