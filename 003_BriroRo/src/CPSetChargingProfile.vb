''' <summary>
''' Builds the binary request that installs a charging profile on a connector and reads the reply.
''' EncodeBin flattens Request.CsChargingProfiles, its schedule and every period into one frame,
''' including the fields that JSON ignores. DecodeBin fills only Response.Status, and the Data
''' constructor decodes at once. The constructors create Request but not its profile, so a caller
''' must assign a profile with a schedule and a period list before EncodeBin, or it throws
''' NullReferenceException.
''' </summary>
Public Class CPSetChargingProfile
    Implements IOCPPCommand

    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.SET_CHARGING_PROFILE
        End Get
    End Property

    Public Property TicketId As String Implements IOCPPCommand.TicketId

    Public Property Request As SetChargingProfileRequest
    Public Property Response As SetChargingProfileResponse
    Public Sub New()
        Me.Request = New SetChargingProfileRequest
        Me.Response = New SetChargingProfileResponse
    End Sub

    Public Sub New(Data As List(Of Byte))
        Me.Request = New SetChargingProfileRequest
        Me.Response = New SetChargingProfileResponse
        Me.DecodeBin(Data)
    End Sub

    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin

        Dim Buffer As Byte() = Nothing
        Using MS As New IO.MemoryStream
            Dim BW As New IO.BinaryWriter(MS)
            BW.Write(CByte(12))
            BW.Write(CByte(Me.OCPPCommand))
            ' After the two header bytes come the connector (1 byte), profile id (4), transaction
            ' id (4), then stack level, purpose, kind and recurrency (1 each), making 15 bytes
            ' before the dates.
            BW.Write(Me.Request.ConnectorId)
            BW.Write(Me.Request.CsChargingProfiles.ChargingProfileId)
            ' Nothing goes out as 0, and CUInt throws OverflowException for a negative transaction
            ' id.
            If (Not Request.CsChargingProfiles.TransactionId.HasValue) Then BW.Write(CUInt(0)) Else BW.Write(CUInt(Request.CsChargingProfiles.TransactionId.Value))
            BW.Write(Me.Request.CsChargingProfiles.StackLevel)
            BW.Write(CByte(Me.Request.CsChargingProfiles.ChargingProfilePurpose))
            BW.Write(CByte(Me.Request.CsChargingProfiles.ChargingProfileKind))
            ' Nothing is written as 0, which is also the value of Daily, so the two encode
            ' identically.
            If (Not Request.CsChargingProfiles.RecurrencyKind.HasValue) Then BW.Write(CByte(0)) Else BW.Write(CByte(Me.Request.CsChargingProfiles.RecurrencyKind.Value))
            ' Each date is encoded by ToolTypes.DateToBin, so its width and its handling of
            ' Nothing come from that helper.
            BW.Write(ToolTypes.DateToBin(Me.Request.CsChargingProfiles.ValidFrom))
            BW.Write(ToolTypes.DateToBin(Me.Request.CsChargingProfiles.ValidTo))

            If (Not Request.CsChargingProfiles.ChargingSchedule.Duration.HasValue) Then BW.Write(CUInt(0)) Else BW.Write(Me.Request.CsChargingProfiles.ChargingSchedule.Duration.Value)
            BW.Write(ToolTypes.DateToBin(Me.Request.CsChargingProfiles.ChargingSchedule.StartSchedule))
            BW.Write(CByte(Me.Request.CsChargingProfiles.ChargingSchedule.ChargingRateUnit))
            ' CUInt rounds half to even, so 7.5 sends 8 and 6.5 sends 6. A negative rate throws
            ' OverflowException.
            If (Not Request.CsChargingProfiles.ChargingSchedule.MinChargingRate.HasValue) Then BW.Write(CUInt(0)) Else BW.Write(CUInt(Request.CsChargingProfiles.ChargingSchedule.MinChargingRate.Value))

            ' The count is one byte, so more than 255 periods throws in CByte. Each period then
            ' adds 7 bytes, so 3 periods add 1 + 21 bytes.
            BW.Write(CByte(Request.CsChargingProfiles.ChargingSchedule.ChargingSchedulePeriod.Count))
            For Each SchedulePeriod As CPChargingSchedulePeriod In Request.CsChargingProfiles.ChargingSchedule.ChargingSchedulePeriod
                BW.Write(SchedulePeriod.StartPeriod)
                ' CUShort rounds the limit to two bytes, so 32.4 sends 32. A negative limit, or
                ' one above 65535, throws OverflowException.
                BW.Write(CUShort(SchedulePeriod.Limit))
                If (Not SchedulePeriod.NumberPhases.HasValue) Then BW.Write(CByte(0)) Else BW.Write(SchedulePeriod.NumberPhases.Value)
            Next


            BW.Close()
            Buffer = MS.ToArray
        End Using

        Return Buffer.ToList
    End Function

    ''' <summary>
    ''' Uses the same reply layout as the clear command: three leading bytes are skipped and the
    ''' status is the fourth. Fewer than four bytes throws EndOfStreamException; otherwise True is
    ''' returned.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using MS As New IO.MemoryStream(Data.ToArray)
            Dim BR As New IO.BinaryReader(MS)
            BR.ReadByte() 'ResponseType
            BR.ReadByte() 'Command
            BR.ReadByte() 'Recipe
            ' The byte is stored unchecked, so any value above 2 gives a Status outside the
            ' defined members.
            Response.Status = BR.ReadByte


            BR.Close()
        End Using
        Return True
    End Function


    Public Class SetChargingProfileResponse

        <Newtonsoft.Json.JsonProperty("status")>
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public Property Status As SET_CHARGE_PROFILE_STATUS


        Public Enum SET_CHARGE_PROFILE_STATUS As Byte
            Rejected = 0
            Accepted = 1
            NotSupported = 2
        End Enum


    End Class

    Public Class SetChargingProfileRequest

        <Newtonsoft.Json.JsonProperty("connectorId")>
        Public Property ConnectorId As Byte

        ''' <summary>
        ''' This is Nothing after construction, and EncodeBin reads it without a check.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("csChargingProfiles")>
        Public Property CsChargingProfiles As CPChargingProfile


    End Class

End Class
