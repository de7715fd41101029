' Drives PeldevelAPI polling and a BridgeDevice relay against a board made by NewBoard, checking
' values both on the API side and in the board's own fields. The first test registers handlers
' that push event names into a blocking queue and waits on them in turn, so each command's effect
' is seen before the next is issued. The second test connects the relay to a local BridgePeer,
' sends one encoded frame through it and checks the reply and the relay's byte counters.
Imports System.Collections.Concurrent
Imports GenIOMobilLib
Imports Xunit

''' <summary>The wall-box API and the TCP bridge, over the stand-in board.</summary>
Public Class WallBoxAndBridgeTests

    <Fact>
    Public Sub PollingReadsTheWallBoxAndSendsChanges()
        Dim board = NewBoard()
        Dim api As New PeldevelAPI
        ' Handlers run on the polling side and only hand event names to the test thread through
        ' this thread-safe queue.
        Dim events As New BlockingCollection(Of String)
        Dim lastState As PeldevelAPI.STATES, days As List(Of String) = Nothing, setup As ChargePointSetup = Nothing
        AddHandler api.OnStateReceived, Sub(s, st, e, t, c)
                                            lastState = st
                                            events.Add("state")
                                        End Sub
        AddHandler api.OnSettingsReceived, Sub(s, cp)
                                               setup = cp
                                               events.Add("settings")
                                           End Sub
        AddHandler api.OnCalendarReceived, Sub(s, d)
                                               days = d
                                               events.Add("calendar")
                                           End Sub
        AddHandler api.OnToggleSent, Sub(s) events.Add("toggled")
        AddHandler api.OnCalendarSent, Sub(s) events.Add("calendar sent")
        AddHandler api.OnSettingsSent, Sub(s) events.Add("settings sent")
        ' Takes events until the named one appears, dropping any others on the way, so waits must
        ' be asked in the order the events arrive; gives up after about five seconds in all.
        Dim wait = Function(name As String)
                       Dim e As String = Nothing
                       Dim until = Date.Now.AddMilliseconds(5000)
                       While events.TryTake(e, 5000) AndAlso Date.Now < until
                           If e = name Then Return True
                       End While
                       Return False
                   End Function
        board.Connect()
        api.SetDevice(board)
        ' Marked connected by hand before polling starts, after the board is connected and
        ' attached.
        api.IsConnected = True
        api.StartPolling()
        Try
            Assert.True(wait("settings") AndAlso wait("state"))
            Assert.Equal(5.75F, setup.CompanyPower)
            Assert.Equal({"WB-0001", "DEMO"}, {setup.Serial, setup.Product})
            Assert.Equal(1.2F, setup.Version)
            Assert.Equal(PeldevelAPI.STATES.DISPONIBLE, lastState)

            ' Each command is queued and must be followed by its sent event and a fresh state
            ' before the next check.
            api.AddCommand(PeldevelAPI.COMMANDS.TOGGLE_CHARGING_ON)
            Assert.True(wait("toggled") AndAlso wait("state"))
            Assert.Equal(PeldevelAPI.STATES.CARGANDO, lastState)

            ' Monday 08-09 and Sunday all day.
            Dim week = Enumerable.Repeat(New String("0"c, 24), 7).ToList()
            ' Monday sets hours 8 and 9, which the board stores as bits 8 and 9: 0x100 + 0x200 =
            ' 0x300.
            week(0) = New String("0"c, 8) & "11" & New String("0"c, 14)
            week(6) = New String("1"c, 24)
            api.SetCalendar(week)
            Assert.True(wait("calendar sent"))
            Assert.Equal(&H300UI, board.Calendar(0))
            api.AddCommand(PeldevelAPI.COMMANDS.GET_CALENDAR)
            Assert.True(wait("calendar"))
            ' Reading the calendar back must rebuild the same seven 24-character strings that were
            ' written.
            Assert.Equal(week, days)

            api.SetSettings(PeldevelAPI.CONNECTION_TYPES.TRIPHASIC, 7.4F, 16)
            Assert.True(wait("settings sent"))
            ' 7.4 is stored on the board as 7400, TRIPHASIC as 1 and 16 unchanged.
            Assert.Equal({1UI, 7400UI, 16UI}, {CUInt(board.Connection), board.CompanyPower, CUInt(board.MaxPower)})
        Finally
            ' Polling is stopped even when an assertion fails, so it does not outlive the test.
            api.StopPolling()
        End Try
    End Sub

    <Fact>
    Public Sub BridgeRelaysFramesBothWays()
        Dim board = NewBoard()
        Using peer As New BridgePeer("00300")
            Dim relay As New BridgeDevice With {.Ip = "127.0.0.1", .Port = peer.Port}
            board.Connect()
            relay.SetDevice(board)
            relay.Connect().Wait()
            ' The relay's ID is filled in after the connection is made, so the test waits for it
            ' before comparing.
            Assert.True(Until(Function() relay.ID IsNot Nothing))
            Assert.Equal("00300", relay.ID)
            Dim request As New ProtocolDorrerix
            request.SetAddress(250)
            peer.Send(request.Encode(New List(Of Byte) From {&H54, &H25}))
            Dim reply = peer.ReadFrame(5000)
            Assert.NotNull(reply)
            Assert.Equal(New Byte() {&H54, 4, 8, 2, 1}, reply.Take(5).ToArray())
            ' The counters are checked after the reply arrives, when the request and the reply
            ' have both passed through the relay.
            Assert.Equal(7, relay.DownloadedBytes)
            Assert.Equal(reply.Count + 5, relay.UploadedBytes)
            relay.Close()
        End Using
    End Sub
End Class
