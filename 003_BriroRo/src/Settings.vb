''' <summary>
''' Holds process-wide settings in shared fields: a firmware path, a web path and a maximum upload
''' file size. Nothing here validates or loads them. The paths stay Nothing and the size stays 0
''' until a caller assigns them.
''' </summary>
Public Class Settings
  Private Shared _FirmwarePath As String
  Public Shared Property FirmwarePath() As String
    Get
      Return _FirmwarePath
    End Get
    Set(ByVal Value As String)
      _FirmwarePath = Value
    End Set
  End Property

  Private Shared _WebPath As String
  Public Shared Property WebPath() As String
    Get
      Return _WebPath
    End Get
    Set(ByVal Value As String)
      _WebPath = Value
    End Set
  End Property

  Private Shared _MaxUploadFileSize As UInt32
  Public Shared Property MaxUploadFileSize() As UInt32
    Get
      Return _MaxUploadFileSize
    End Get
    Set(ByVal Value As UInt32)
      _MaxUploadFileSize = Value
    End Set
  End Property

End Class
