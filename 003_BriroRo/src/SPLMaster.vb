' Polls an energy analyzer over Modbus TCP on port 502, turns its two-register reading into a
' building figure, and reports the outcome through events. The constructor copies the setup and
' hooks three handlers on the client. ReadSPL either sends a read request or tries to start the
' connection, and the reply comes back later through those handlers. A data reply updates Value
' and BuildingPower, clears the analyzer's communication error and raises OnPowerUpdated. A
' timeout registers that error and raises OnError, and a Modbus exception only raises OnError.
Imports NLog.Fluent
Imports DS = DataStore

#Region "Energy Analyzers EM300"

Public Class SPLMaster
    Public Property SPL As New ModbusTCPClient

    Public Property Value As Integer
    Public Property [Error] As String = ""

    Public Setup As New EnergyAnalyzerSetup

    ''' <summary>
    ''' Shared by every instance, so all analyzers are read at the same register address.
    ''' </summary>
    Public Shared Property SPLModbusWord As Integer

    Public ReadOnly Property IsConnected
        Get
            Return SPL.IsConnected
        End Get
    End Property
    Public Property BuildingPower As Single

    Public Sub New(ByVal EA As DS.Models.EnergyAnalyzers)
        Setup.IpAddress = EA.IpAddress
        ' Enum.Parse needs EA.Connection to be a member name of CONNECTIONS and throws otherwise.
        Setup.Connection = [Enum].Parse(GetType(IInstallation.CONNECTIONS), EA.Connection)
        Setup.PollingInterval = EA.PollingInterval

        SPL.Ip = EA.IpAddress
        SPL.Port = 502
        AddHandler SPL.OnModbusTimeout, AddressOf SPLTimeout
        AddHandler SPL.OnModbusExceptionReceived, AddressOf SPLException
        AddHandler SPL.OnModbusDataReceived, AddressOf SPLDataReceived
        Log.Info(String.Format("Load SPL Device {0}:{1}", SPL.Ip, SPL.Port))
    End Sub

    Private Sub SPLDataReceived(Sender As Object, MBPacket As ProtocolModbusTCP.MBPacket)
        ' Each register arrives high byte first, and the low word comes first. For example, bytes
        ' 00 10 00 01 give p1 = 16, p2 = 1 and Value = 65552. The value is a signed 32-bit one, so
        ' FF F9 FF FF gives -7.
        Dim p1 = MBPacket.Data(0) * 256 + MBPacket.Data(1)
        Dim p2 = MBPacket.Data(2) * 256 + MBPacket.Data(3)
        Value = (p2 << 16) Or p1
        [Error] = ""
        If Setup.Connection = IInstallation.CONNECTIONS.TRIPHASIC Then
            ' Three-phase readings are divided by √3·400, so Value 6928 gives 6928000 / 692.8 ≈
            ' 9999.7, which rounds to 10000. Single-phase readings are divided by 230, so Value 23
            ' gives 100.
            BuildingPower = Math.Round(Value * 1000.0 / (Math.Sqrt(3) * 400.0))
        Else
            BuildingPower = Math.Round(Value * 1000.0 / (230.0))
        End If
        ErrorsManager.Clear(Setup.IpAddress, UserError.ERROR_CODES.NO_TCP_ENERGY_ANALYZER)
        RaiseEvent OnPowerUpdated(Me, BuildingPower)
    End Sub

    Private Sub SPLException(Sender As Object, MBPacket As ProtocolModbusTCP.MBPacket, [Exception] As ProtocolModbusTCP.EXCEPTIONS)
        [Error] = String.Format("Modbus Exception({0})", [Exception])
        RaiseEvent OnError(Me, [Error])
    End Sub

    Private Sub SPLTimeout(Sender As Object)
        [Error] = "No Communication"
        ' Only timeouts register an error with ErrorsManager, and SPLDataReceived clears it on the
        ' next good reply.
        ErrorsManager.Add(Setup.IpAddress, UserError.ERROR_CODES.NO_TCP_ENERGY_ANALYZER, UserError.ERROR_LEVELS.ERROR, Nothing)
        RaiseEvent OnError(Me, [Error])
    End Sub

    Public Function ReadSPL() As Boolean
        If SPL Is Nothing Then
            Return False
        End If
        Try
            If SPL.IsConnected Then
                SPL.ReadInputRegisters(1, 1, SPLModbusWord, 2)
            Else
                ' When disconnected, this call only starts the connection, and the read happens on
                ' a later call. A True result therefore means only that a request was sent or a
                ' connection was opened.
                If Not SPL.Start Then
                    [Error] = "No Comunication"
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Log.Error(String.Format("Error on Scan SPL Cause:{0}", ex.Message))
            Return False
        End Try
    End Function

    Public Event OnPowerUpdated(Sender As Object, Value As Integer)
    Public Event OnError(Sender As Object, [Error] As String)

End Class

#End Region
