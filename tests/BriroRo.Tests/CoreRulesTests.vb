Imports BriroRo
Imports GenIOMobilLib
Imports Xunit

''' <summary>
''' Rules the card link and the OCPP commands rest on.
''' </summary>
Public Class CoreRulesTests

    <Fact>
    Public Sub TicketManager_TicketsAreUniqueFitTheCardFieldAndAreRecognised()
        TicketManager.Init()
        Dim Tickets = Enumerable.Range(0, 1000).Select(Function(i) TicketManager.GetTicket()).ToList()
        Assert.Equal(1000, Tickets.Distinct().Count())
        Assert.All(Tickets, Sub(t)
                                Assert.True(t.Length <= Card.ENCODING_TICKET_LEN)
                                Assert.DoesNotContain(",", t)
                                Assert.True(TicketManager.IsGalroRoTicket(t))
                            End Sub)
        Assert.False(TicketManager.IsGalroRoTicket(Guid.NewGuid().ToString()))
        Assert.False(TicketManager.IsGalroRoTicket("EM-1"))
        Assert.False(TicketManager.IsGalroRoTicket(Nothing))

        Dim First = TicketManager.GetIdTransaction()
        Assert.True(TicketManager.GetIdTransaction() > First)
    End Sub

    <Fact>
    Public Sub OCPPCommands_BusBytes()
        Dim Change As New CPChangeConfiguration
        Change.Request.Key = CPKeyValue.KEY_REQUESTED.HeartbeatInterval
        Change.Request.Value = "300"
        Assert.Equal(New Byte() {12, 10, CByte(CPKeyValue.KEY_REQUESTED.AllowOfflineTxForUnknownId), 44, 1, 0, 0}, Change.EncodeBin().ToArray())
        Assert.True(Change.DecodeBin(New List(Of Byte) From {0, 4, 10, 2}))
        Assert.Equal(CPChangeConfiguration.ChangeConfigurationResponse.CONFIG_STATUS.RebootRequired, Change.Response.Status)

        Dim GetConf As New CPGetConfiguration
        GetConf.Request.Key = New List(Of CPKeyValue.KEY_REQUESTED) From {CPKeyValue.KEY_REQUESTED.SetupModel}
        Assert.Equal(New Byte() {12, 17, CByte(CPKeyValue.KEY_REQUESTED.SetupModel)}, GetConf.EncodeBin().ToArray())
        Dim Answer As New List(Of Byte) From {0, 4, 17, CByte(CPKeyValue.KEY_REQUESTED.SetupModel), 5}
        Answer.AddRange(Text.Encoding.ASCII.GetBytes("1:TOR"))
        GetConf.DecodeBin(Answer)
        Assert.Equal("SetupModel", GetConf.Response.ConfigurationKey(0).Key)
        Assert.Equal("1:TOR", GetConf.Response.ConfigurationKey(0).Value)
    End Sub

    <Fact>
    Public Sub CardProfile_DecodesWhatItEncodes()
        Dim Profile As New CardProfile With {.Owner = 7, .DeviceType = CardProfile.DEVICE_TYPES.METER, .Address = 258, .Channel = 3,
            .Protocol = IProtocol.PROTOCOLS.MODBUS, .PollingTime = 1000, .Payload = New List(Of Byte) From {10}}
        Dim Bytes = Profile.EncodeBin()
        Assert.Equal(New Byte() {2, 7, 0, 1, 2, 1, 3, 2, &HE8, 3, 1, 0, 10}, Bytes.ToArray())

        Dim Decoded As New CardProfile
        Decoded.DecodeBin(Bytes)
        Assert.Equal(Profile.Owner, Decoded.Owner)
        Assert.Equal(Profile.DeviceType, Decoded.DeviceType)
        Assert.Equal(Profile.Address, Decoded.Address)
        Assert.Equal(Profile.Channel, Decoded.Channel)
        Assert.Equal(Profile.Protocol, Decoded.Protocol)
        Assert.Equal(Profile.PollingTime, Decoded.PollingTime)
        Assert.Equal(Profile.Payload, Decoded.Payload)
    End Sub

    <Fact>
    Public Sub ProtocolDorrerixExtended_CarriesLongCardsAndDropsABadChecksum()
        Dim Link As New ProtocolDorrerixExtended
        Dim Long1 = Enumerable.Range(0, 600).Select(Function(i) CByte(i Mod 256)).ToList()
        Dim Short1 As New List(Of Byte) From {5, 1, 9}
        Dim Bad = Link.Encode(New List(Of Byte) From {4, 4, 4})
        Bad(Bad.Count - 2) = CByte(Bad(Bad.Count - 2) Xor 1)

        Dim Wire As New List(Of Byte)
        Wire.AddRange(Link.Encode(Long1))
        Wire.AddRange(Bad)
        Wire.AddRange(Link.Encode(Short1))

        Dim Received As New List(Of List(Of Byte))
        While Link.Decode(Wire)
            Received.Add(Link.Payload.ToList())
        End While
        Assert.Equal(2, Received.Count)
        Assert.Equal(Long1, Received(0))
        Assert.Equal(Short1, Received(1))
        Assert.Empty(Wire)
    End Sub
End Class
