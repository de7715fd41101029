' Profile of a polled device that travels as a binary card and also schedules its own polls. Start
' creates a one-shot timer from PollingTime. Each Elapsed raises OnPollTime and then, under a lock
' on the instance, restarts the timer unless Stop has set Stopped, so the next wait begins only
' after the subscribers return.
Imports System.IO
Imports System.Timers

Public Class CardProfile
    Inherits Card
	Public enum DEVICE_TYPES As Byte
        CHARGE_POINT = 0
        METER = 1
    End Enum
	
	Overrides ReadOnly Property Type As CARD_TYPES = CARD_TYPES.PROFILE

   
    Public Property DeviceType As DEVICE_TYPES
    Public Property Address As UInt16
    Public Property Channel As Byte
    Public Property Protocol As IProtocol.PROTOCOLS
    Public Property PollingTime As UInt16
    Public Property Payload As List(Of Byte)


    Public Event OnPollTime(ByVal Sender As Object)

    Private WithEvents TmrPolling As Timers.Timer
    ' Set by Stop, so a handler still running then does not restart the timer.
    Private Stopped As Boolean

    Public Overrides Function EncodeBin() As List(Of Byte)
        Dim Data As List(Of Byte)
        '----- Before anything, get the octets -----
        Using ms = New MemoryStream

            Dim bw = New BinaryWriter(ms)
            bw.Write(Type)
            bw.Write(Owner)
            bw.Write(Seq)
            bw.Write(DeviceType)
            ' Address, PollingTime and the payload length each take two little-endian bytes.
            bw.Write(Address)
            bw.Write(Channel)
            bw.Write(Protocol)
            bw.Write(PollingTime)
            bw.Write(CUShort(Payload.Count))
            bw.Write(Payload.ToArray())
            bw.Close()

            Data = ms.ToArray().ToList()
        End Using
        Return Data

    End Function

    Public Overrides Function DecodeBin(Data As List(Of Byte)) As Boolean
        Using ms = New MemoryStream(Data.ToArray())
            Dim br = New BinaryReader(ms)
            br.ReadByte() 'Type
            Owner = br.ReadByte()
            br.ReadByte() 'Seq
            ' DeviceType and Protocol are read back as single bytes.
            DeviceType = br.ReadByte()
            Address = br.ReadUInt16
            Channel = br.ReadByte()
            Protocol = br.ReadByte()
            PollingTime = br.ReadUInt16()
            Dim PayloadLen As UInt16 = br.ReadUInt16
            Payload = br.ReadBytes(PayloadLen).ToList()
            br.Close()
        End Using
        Return True
    End Function

    Public Sub Start()

        Stopped = False
        ' Each Start makes a new timer, and the WithEvents field moves the Elapsed handler onto
        ' it.
        TmrPolling = New Timers.Timer
        TmrPolling.AutoReset = False
        ' Interval is in milliseconds, and a PollingTime of 0 makes this assignment throw
        ' ArgumentException.
        TmrPolling.Interval = PollingTime
        TmrPolling.Start()
    End Sub

    Public Sub [Stop]()
        ' Sharing this lock with the Elapsed handler keeps Stop from falling between that
        ' handler's Stopped check and its restart.
        SyncLock Me
            Stopped = True
            If (TmrPolling IsNot Nothing) Then
                TmrPolling.Stop()
            End If
        End SyncLock
    End Sub

    Private Sub TmrPolling_Elapsed(sender As Object, e As ElapsedEventArgs) Handles TmrPolling.Elapsed
        '----- Event -----
        RaiseEvent OnPollTime(Me)

        ' Recall Timer, unless Stop was called meanwhile
        SyncLock Me
            If Not Stopped Then TmrPolling.Start()
        End SyncLock
    End Sub
End Class
