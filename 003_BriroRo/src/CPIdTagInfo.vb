' Describes an id tag's authorization state as returned in Authorize replies, in both JSON and
' binary form.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class CPIdTagInfo
  Public Const TAG_LEN = 21

  Public Enum IDTAG_STATUS As Byte
    Accepted
    Blocked
    Expired
    Invalid
    ConcurrentTx
  End Enum

  ''' <summary>
  ''' Nothing is left out of the JSON and becomes seven zero bytes in DateToBin.
  ''' </summary>
  <JsonProperty("expiryDate", NullValueHandling:=NullValueHandling.[Ignore])>
  Property ExpiryDate As DateTime?

  <JsonProperty("parentIdTag", NullValueHandling:=NullValueHandling.[Ignore])>
  Property ParentIdTag As String


  <JsonConverter(GetType(StringEnumConverter))>
  <JsonProperty("status")>
  Property Status As IDTAG_STATUS

End Class
