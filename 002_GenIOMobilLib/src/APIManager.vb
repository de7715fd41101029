' Sends API calls to a board through a GenIODevice and matches replies by board id. SetDevice must
' run before SendCommand. SendCommand puts BoardId in front of the payload, wraps it as an
' API_CALL command, starts a one-shot timer and writes the package. An incoming API_ANSWER frame
' with the same id stops the timer and raises OnAPIAnswer. If no answer arrives in time, OnTimeout
' fires instead.
Imports System.Timers

Public Class APIManager
    Const DEFAULT_TO As Integer = 1000

#Region "Base API"
    'Variables
    Private WithEvents oDevice As GenIODevice

    'Timeout
    Private WithEvents tmrTimeout As New Timers.Timer

    'Board Id
    Public Property BoardId As UShort
    Public Event OnAPIAnswer(Sender As Object, Data As List(Of Byte))
    Public Event OnTimeout(Sender As Object)

    Public Sub SetDevice(Dev As IDevice)
        oDevice = New GenIODevice
        oDevice.SetDevice(Dev)
        oDevice.SetProtocol(GenIODevice.PROTOCOL_TYPES.STANDARD, 1)
    End Sub
#End Region

#Region "Send / Answer"
    Public Function SendCommand(Data As List(Of Byte)) As Boolean
        Dim oDevPayload As List(Of Byte) = New List(Of Byte)
        Dim oCmd As GenIOCommand = Nothing

        'Device Id
        oDevPayload.Add(CByte(BoardId And &HFF))
        ' BoardId is sent low byte first, so &H1234 becomes &H34, &H12, the order BitConverter
        ' reads back on little-endian platforms.
        oDevPayload.Add(CByte((BoardId And &HFF00) >> 8))
        oDevPayload.AddRange(Data)

        'Serial dev request -> Add to standard payload
        oCmd = New GenIOCommand(GenIOCommand.GENIO_COMMANDS.API_CALL, oDevPayload.ToArray)

        'Open channel always wait for answer
        StartTimeout(DEFAULT_TO)
        Return oDevice.Write(GenIOCommandsManager.Instance().DoPackage(oCmd))
    End Function

    Private Sub oDevice_IncommingData(Sender As Object, Data As List(Of Byte)) Handles oDevice.IncommingData
        Try
            If Data(0) = GenIOCommand.GENIO_COMMANDS.API_ANSWER Then
                ' Bytes 1 and 2 hold the board id, and only data after this 3-byte header is
                ' raised. A frame too short to read throws and is dropped by the Catch.
                If BitConverter.ToUInt16(Data.ToArray, 1) = BoardId Then
                    StopTimeout()
                    RaiseEvent OnAPIAnswer(Me, Data.Skip(3).ToList)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Timeout"
    Public Sub StartTimeout(Optional TimeoutInterval As Integer = DEFAULT_TO)
        tmrTimeout.Interval = TimeoutInterval
        ' With AutoReset False, each StartTimeout call raises Elapsed at most once.
        tmrTimeout.AutoReset = False
        tmrTimeout.Start()
    End Sub

    Public Sub StopTimeout()
        tmrTimeout.Stop()
    End Sub

    Private Sub tmrTimeout_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrTimeout.Elapsed
        RaiseEvent OnTimeout(Me)
    End Sub
#End Region
End Class
