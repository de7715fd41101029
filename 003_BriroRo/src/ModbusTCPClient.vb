' Wraps a TCPDevice and the ProtocolModbusTCP encoder/decoder as a request/reply Modbus client
' with a timeout. Each request method arms a one-shot timer and writes the encoded frame. Incoming
' bytes go to the decoder, whose packet or exception events stop the timer and are re-raised to
' the caller. If no reply arrives in time, the timer raises OnModbusTimeout instead. A connection
' failure or I/O error closes the device, but it does not disarm a pending timeout.
Imports BriroRo.Common
Imports Timer = System.Timers.Timer

Public Class ModbusTCPClient
    ''' <summary>
    ''' Reply timeout in milliseconds, used as the System.Timers.Timer interval.
    ''' </summary>
    Private TIMEOUT As Integer = 2000
    Public Property Ip As String
    ''' <summary>
    ''' Copied into the device only by Start, so it must be set before connecting.
    ''' </summary>
    Public Property Port As UInt16 = 512
    Private WithEvents oDev As New TCPDevice
    Private WithEvents oProtocol As New ProtocolModbusTCP
    Private WithEvents tmrTimeout As Timer
    ''' <summary>
    ''' Guards replacement and disposal of tmrTimeout between caller, timer and receive threads.
    ''' </summary>
    Private ReadOnly TimeoutLock As New Object
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return oDev.IsConnected
        End Get
    End Property
    Public Event OnModbusDataReceived(ByVal Sender As Object, ByVal MBPacket As ProtocolModbusTCP.MBPacket)
    Public Event OnModbusExceptionReceived(ByVal Sender As Object, ByVal MBPacket As ProtocolModbusTCP.MBPacket, ByVal Exception As ProtocolModbusTCP.EXCEPTIONS)
    Public Event OnModbusTimeout(ByVal Sender As Object)

    ''' <summary>
    ''' Returns the device's Connect result; any exception is logged and reported as False.
    ''' </summary>
    Public Function Start() As Boolean
        Try
            ' This timer is never started; StartTimeout replaces it before each request.
            tmrTimeout = New Timer()
            tmrTimeout.Interval = TIMEOUT
            tmrTimeout.AutoReset = False
            With oDev
                .Ip = Ip
                .TCPPort = Port
                Log.Info($"Modbus: Connecting to {Ip}:{Port}")
                Return .Connect
            End With
        Catch ex As Exception
            Log.Error($"Modbus: Error on Connecting to {Ip}:{Port}")
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does not stop a pending timeout, so OnModbusTimeout can still fire after closing.
    ''' </summary>
    Public Function Close() As Boolean
        If oDev Is Nothing Then Return False
        Try
            oDev.Close()
            Log.Info("Modbus: Connection Closed")
            Return True
        Catch ex As Exception
            Log.Error("Modbus: Error on Closing Connection")
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only means the request was written; the reply or timeout arrives later through the
    ''' events. Every request method below follows this same pattern.
    ''' </summary>
    Public Function ReadCoils(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal numInputs As UInt16) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Read Coils {StartAddress},{numInputs}")
            ' Arm the timeout before the request is written, so a reply that comes back while
            ' the write completes finds it armed and stops it.
            StartTimeout()
            oDev.Write(oProtocol.ReadCoils(Id, Unit, StartAddress, numInputs))
            Return True
        Else
            Return False
        End If
    End Function
    Public Function ReadInputRegisters(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal numInputs As UInt16) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Read Input Registers {StartAddress},{numInputs}")
            StartTimeout()
            oDev.Write(oProtocol.ReadInputRegisters(Id, Unit, StartAddress, numInputs))
            Return True
        Else
            Return False
        End If
    End Function
    Public Function WriteSingleCoils(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal OnOff As Boolean) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Write Single Coil {StartAddress},{OnOff}")
            StartTimeout()
            oDev.Write(oProtocol.WriteSingleCoils(Id, Unit, StartAddress, OnOff))
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Values are passed through unchanged along with NumBits; the encoder is responsible for
    ''' packing them.
    ''' </summary>
    Public Function WriteMultipleCoils(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal NumBits As UInt16, ByVal Values As Byte()) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Write Multiple Coils {StartAddress},{NumBits}")
            StartTimeout()
            oDev.Write(oProtocol.WriteMultipleCoils(Id, Unit, StartAddress, NumBits, Values))
            Return True
        Else
            Return False
        End If
    End Function
    Public Function WriteSingleRegister(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal Values As Byte()) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Write Single Register {StartAddress}")
            StartTimeout()
            oDev.Write(oProtocol.WriteSingleRegister(Id, Unit, StartAddress, Values))
            Return True
        Else
            Return False
        End If
    End Function
    Public Function WriteMultipleRegisters(ByVal Id As Integer, ByVal Unit As Byte, ByVal StartAddress As UInt16, ByVal Values As Byte()) As Boolean
        If IsConnected Then
            Log.Info($"Modbus: Write Multiple Register {StartAddress}")
            StartTimeout()
            oDev.Write(oProtocol.WriteMultipleRegisters(Id, Unit, StartAddress, Values))
            Return True
        Else
            Return False
        End If
    End Function

#Region "Timeout"
    ''' <summary>
    ''' A fresh timer is created per request instead of restarting the old one. Assigning a
    ''' WithEvents field moves the Handles wiring to the new instance, so an older timer's Elapsed
    ''' no longer reaches the handler.
    ''' </summary>
    Public Sub StartTimeout()
        SyncLock TimeoutLock                                            'The timer fires, and replies arrive, on other threads
            tmrTimeout = New Timer()
            tmrTimeout.Interval = TIMEOUT
            tmrTimeout.AutoReset = False
            tmrTimeout.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing when no timer is armed. Setting the field to Nothing also detaches the Elapsed
    ''' handler.
    ''' </summary>
    Public Sub StopTimeout()
        SyncLock TimeoutLock
            If tmrTimeout IsNot Nothing Then
                tmrTimeout.Stop()
                tmrTimeout.Dispose()
                tmrTimeout = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' StopTimeout re-enters TimeoutLock, which SyncLock allows on the same thread.
    ''' </summary>
    Private Sub tmrTimeout_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrTimeout.Elapsed
        SyncLock TimeoutLock
            If sender IsNot tmrTimeout Then Return                      'Replaced by a newer request's timer, or stopped by a reply
            StopTimeout()
        End SyncLock
        ' Raised outside the lock so subscribers never run while holding TimeoutLock.
        RaiseEvent OnModbusTimeout(Me)
    End Sub


#End Region

#Region "Internal Events"
    Private Sub oDev_OnConnectionError(Sender As Object) Handles oDev.OnConnectionError
        Log.Info("Modbus: TCP Client Connection Error")
    End Sub

    ''' <summary>
    ''' Raw bytes go to the decoder, which raises OnPacketReceived or OnException handled below.
    ''' </summary>
    Private Sub oDev_OnIncommingData(Data As List(Of Byte)) Handles oDev.OnIncommingData
        oProtocol.Decode(Data)
    End Sub

    Private Sub oDev_OnConnectionStablished(Sender As Object) Handles oDev.OnConnectionStablished
    End Sub

    ''' <summary>
    ''' Closes the device without disarming a pending timeout, which still reports as
    ''' OnModbusTimeout.
    ''' </summary>
    Private Sub oDev_OnConnectionFail(Sender As Object) Handles oDev.OnConnectionFail
        Close()
    End Sub

    Private Sub oDev_OnConnectionClosed(Sender As Object, Origin As DeviceBase.CLOSE_ORIGIN) Handles oDev.OnConnectionClosed
    End Sub

    Private Sub oDev_OnIOError(Sender As Object, Operation As TCPDevice.ASYNC_OPERATIONS) Handles oDev.OnIOError
        Close()
    End Sub

    ''' <summary>
    ''' Stops the timer first so a late Elapsed cannot also report this request as timed out. The
    ''' raw exception byte is then cast to the EXCEPTIONS enum.
    ''' </summary>
    Private Sub oProtocol_OnException(Sender As Object, MBPacket As ProtocolModbusTCP.MBPacket, IdException As Byte) Handles oProtocol.OnException
        StopTimeout()
        RaiseEvent OnModbusExceptionReceived(Me, MBPacket, CType(IdException, ProtocolModbusTCP.EXCEPTIONS))
    End Sub

    ''' <summary>
    ''' Stops the timer before notifying, so each answered request produces a data event and no
    ''' timeout.
    ''' </summary>
    Private Sub oProtocol_OnPacketReceived(Sender As Object, MBPacket As ProtocolModbusTCP.MBPacket) Handles oProtocol.OnPacketReceived
        StopTimeout()
        RaiseEvent OnModbusDataReceived(Me, MBPacket)
    End Sub
#End Region
End Class
