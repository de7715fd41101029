''' <summary>
''' Outcome of one report upload: success flag, time, error text and file name.
''' </summary>
Public Class ReportingResult
  Property IsSuccessfull As Boolean
  Property TransactionTimestamp As Date

  Property TransactionError As String
  Property FileName As String
End Class
