''' <summary>
''' Builds the binary request that clears charging profiles and reads the reply. EncodeBin turns the
''' optional Request filters into a fixed 8-byte frame. DecodeBin fills only Response.Status, and
''' the Data constructor runs it straight away, leaving Request empty. Both constructors create
''' Request and Response, so neither is Nothing unless a caller replaces it.
''' </summary>
Public Class CPClearChargingProfile
    Implements IOCPPCommand

    Public ReadOnly Property OCPPCommand As IOCPPCommand.COMMANDS Implements IOCPPCommand.OCPPCommand
        Get
            Return IOCPPCommand.COMMANDS.CLEAR_CHARGING_PROFILE
        End Get
    End Property

    Public Property TicketId As String Implements IOCPPCommand.TicketId

    Public Property Request As ClearChargingProfileRequest
    Public Property Response As ClearChargingProfileResponse
    Public Sub New()
        Me.Request = New ClearChargingProfileRequest
        Me.Response = New ClearChargingProfileResponse
    End Sub

    Public Sub New(Data As List(Of Byte))
        Me.Request = New ClearChargingProfileRequest
        Me.Response = New ClearChargingProfileResponse
        Me.DecodeBin(Data)
    End Sub

    Public Function EncodeBin() As List(Of Byte) Implements IOCPPCommand.EncodeBin

        Dim Buffer As Byte() = Nothing
        Using MS As New IO.MemoryStream
            Dim BW As New IO.BinaryWriter(MS)
            ' The frame opens with the constant 12 and the command code, one byte each; a reply is
            ' read with its own three leading bytes skipped.
            BW.Write(CByte(12))
            BW.Write(CByte(Me.OCPPCommand))
            ' Absent filters become sentinels: Id becomes a 4-byte little-endian 0, and the byte
            ' fields become 255. For example, Id=7 with only ConnectorId=1 set gives 0C, command,
            ' 07 00 00 00, 01, FF, FF. A real Id of 0, or a byte field of 255, encodes the same as
            ' absent.
            If (Me.Request.Id.HasValue) Then BW.Write(Me.Request.Id.Value) Else BW.Write(CUInt(0))
            If (Me.Request.ConnectorId.HasValue) Then BW.Write(Me.Request.ConnectorId.Value) Else BW.Write(CByte(255))
            If (Me.Request.ChargingProfilePurpose.HasValue) Then BW.Write(CByte(Me.Request.ChargingProfilePurpose.Value)) Else BW.Write(CByte(255))
            If (Me.Request.StackLevel.HasValue) Then BW.Write(Me.Request.StackLevel.Value) Else BW.Write(CByte(255))

            ' Closing flushes the writer into MS, and MemoryStream.ToArray still works after the
            ' stream is closed.
            BW.Close()
            Buffer = MS.ToArray
        End Using

        Return Buffer.ToList
    End Function

    ''' <summary>
    ''' Data must hold at least four bytes, or ReadByte throws EndOfStreamException; Nothing fails
    ''' at ToArray. Bytes past the fourth are ignored, and True is returned whenever nothing throws.
    ''' </summary>
    Public Function DecodeBin(Data As List(Of Byte)) As Boolean Implements IOCPPCommand.DecodeBin
        Using MS As New IO.MemoryStream(Data.ToArray)
            Dim BR As New IO.BinaryReader(MS)
            BR.ReadByte() 'ResponseType
            BR.ReadByte() 'Command
            BR.ReadByte() 'Recipe
            ' The raw byte is stored without a range check, so a value such as 2 leaves a Status
            ' that matches neither defined member.
            Me.Response.Status = (BR.ReadByte())

            BR.Close()
        End Using
        Return True
    End Function

    Public Class ClearChargingProfileResponse

        <Newtonsoft.Json.JsonProperty("status")>
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public Property Status As CHARGE_PROFILE_STATUS


        Public Enum CHARGE_PROFILE_STATUS As Byte
            Unknown = 0
            Accepted = 1
        End Enum


    End Class

    Public Class ClearChargingProfileRequest


        ''' <summary>
        ''' Each filter is dropped from JSON when Nothing and replaced by a sentinel in EncodeBin.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("id", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property Id As UInt32?

        <Newtonsoft.Json.JsonProperty("connectorId", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property ConnectorId As Byte?

        <Newtonsoft.Json.JsonProperty("chargingProfilePurpose", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public Property ChargingProfilePurpose As CPChargingProfile.CHARGE_PROFILE_PURPOSE?

        <Newtonsoft.Json.JsonProperty("stackLevel", NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property StackLevel As Byte?


    End Class

End Class
