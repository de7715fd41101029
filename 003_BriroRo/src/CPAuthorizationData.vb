Imports Newtonsoft.Json

''' <summary>
''' One entry of a local authorization list (SendLocalList).
''' </summary>
Public Class CPAuthorizationData
    <JsonProperty("idTag")>
    Public Property IdTag As String

    <JsonProperty("idTagInfo", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property IdTagInfo As CPIdTagInfo
End Class
