' Exports charging transactions for a date range to semicolon-separated files and uploads them
' over SFTP. InstallationId selects the installation whose charge points name each connector and
' whose report settings drive TestReporting. Host, Port, User and Password supply the SFTP login.
' All of these are shared, so they must be set before the export or send methods are called. Send
' records its outcome in the shared TransactionResult, which TestReporting returns after
' generating a file and sending it.
Imports System.IO
Imports DataStore.Models
Imports Renci.SshNet

Public Class StatisticsManager
  ''' <summary>
  ''' A single instance shared by all callers. Each Send call overwrites all four of its fields.
  ''' </summary>
  Public Shared TransactionResult As New ReportingResult

  Private Shared _InstallationId As Integer
  Public Shared Property InstallationId() As Integer
    Get
      Return _InstallationId
    End Get
    Set(ByVal Value As Integer)
      _InstallationId = Value
    End Set
  End Property

  ''' <summary>
  ''' Re-read on every access, so changing InstallationId immediately changes which installation's
  ''' charge points are used.
  ''' </summary>
  Protected Shared ReadOnly Property MyInstall As Installation
    Get
      Return InstallationsManager.Installations(InstallationId)
    End Get
  End Property

  Private Shared _Host As String
  Public Shared Property Host() As String
    Get
      Return _Host
    End Get
    Set(ByVal Value As String)
      _Host = Value
    End Set
  End Property

  Private Shared _Port As Integer
  Public Shared Property Port() As Integer
    Get
      Return _Port
    End Get
    Set(ByVal Value As Integer)
      _Port = Value
    End Set
  End Property

  Private Shared _User As String
  Public Shared Property User() As String
    Get
      Return _User
    End Get
    Set(ByVal Value As String)
      _User = Value
    End Set
  End Property

  Private Shared _Password As String
  Public Shared Property Password() As String
    Get
      Return _Password
    End Get
    Set(ByVal Value As String)
      _Password = Value
    End Set
  End Property

  ''' <summary>
  ''' Writes one line per transaction returned for the range. FileMode.Create replaces any existing
  ''' file of the same name.
  ''' </summary>
  Public Shared Sub GenerateTransactions(FileName As String, From As Date, [To] As Date)
    Dim Stats As New DbStatistics
    Dim Store As New DbStore
    Dim List As List(Of Transactions) = Stats.GetTransactions(From, [To])
    ' When any toroidals exist, the header has no ENERGY column, and each row stops after TO so it
    ' still lines up with that header.
    Dim HasToroidals As Boolean = Store.GetToroidals() > 0
    Using FileS As New System.IO.FileStream(FileName, FileMode.Create)
      Using Writter As New System.IO.StreamWriter(FileS)
        If HasToroidals Then
          Writter.WriteLine($"TRANSACTION_ID;BOX_ID;CONNECTOR;NAME;TAG;FROM;TO")
        Else
          Writter.WriteLine($"TRANSACTION_ID;BOX_ID;CONNECTOR;NAME;TAG;FROM;TO;ENERGY")
        End If
        For Each item In List
          ' If a record fails partway, for example because of an unknown BoxId or connector, the
          ' error is logged and the fields already written stay in the file, ending their line.
          Try
            Writter.Write($"{item.TransactionId};")
            Writter.Write($"{item.BoxId};")
            Writter.Write($"{item.Connector};")
            ' Record connectors are 1-based while the Connectors list is 0-based, so connector 1
            ' reads Connectors(0).
            Writter.Write($"{MyInstall.CPManager.ChargePoints(item.BoxId).Connectors(item.Connector - 1).Setup.Name};")
            Writter.Write($"{item.Tag};")
            Writter.Write($"{item.From};")
            If Not HasToroidals Then
              Writter.Write($"{item.To};")
              Writter.WriteLine($"{item.Energy};")
            Else
              Writter.WriteLine($"{item.To};")
            End If
          Catch ex As Exception
            Log.Error($"Error exporting record. Is Corrupted. Cause {ex.Message}")
            Writter.WriteLine()
          End Try
        Next
        Writter.Close()
      End Using
      FileS.Close()
    End Using
  End Sub

  ''' <summary>
  ''' Writes a "T" row for each transaction, followed by its "M" meter-value rows. A T row leaves
  ''' POWER and TIMESTAMP empty. An M row leaves NAME, TAG, FROM and TO empty, so both row kinds
  ''' line up with the single header.
  ''' </summary>
  Public Shared Sub GenerateDetailedTransactions(FileName As String, From As Date, [To] As Date)
    Dim Stats As New DbStatistics
    Dim List As List(Of Transactions) = Stats.GetTransactions(From, [To])
    Dim MeterValues As List(Of MeterValues)
    Using FileS As New System.IO.FileStream(FileName, FileMode.Create)
      Using Writter As New System.IO.StreamWriter(FileS)
        Writter.WriteLine("TYPE;TRANSACTION_ID;BOX_ID;CONNECTOR;NAME;TAG;FROM;TO;ENERGY;POWER;TIMESTAMP")
        For Each item In List
          Try
            Writter.Write("T;")
            Writter.Write($"{item.TransactionId};")
            Writter.Write($"{item.BoxId};")
            Writter.Write($"{item.Connector};")
            Writter.Write($"{MyInstall.CPManager.ChargePoints(item.BoxId).Connectors(item.Connector - 1).Setup.Name};")
            Writter.Write($"{item.Tag};")
            Writter.Write($"{item.From};")
            Writter.Write($"{item.To};")
            Writter.WriteLine($"{item.Energy};")
            ' Queries meter values once per transaction, so the number of database calls grows
            ' with the number of transactions in the range.
            MeterValues = Stats.GetTransactionMeterValues(item.TransactionId)
            For Each MValue In MeterValues
              Writter.Write("M;")
              Writter.Write($"{MValue.TransactionId};")
              Writter.Write($"{MValue.BoxId};")
              Writter.Write($"{MValue.Connector};")
              ' These four empty fields fill NAME, TAG, FROM and TO for the meter-value row.
              Writter.Write(";")
              Writter.Write(";")
              Writter.Write(";")
              Writter.Write(";")
              Writter.Write($"{MValue.Energy};")
              Writter.Write($"{MValue.Power};")
              Writter.WriteLine($"{MValue.Timestamp};")
            Next
          Catch ex As Exception
            Log.Error($"Error exporting record. Is Corrupted. Cause {ex.Message}")
            Writter.WriteLine()
          End Try
        Next
        Writter.Close()
      End Using
      FileS.Close()
    End Using
  End Sub

  ''' <summary>
  ''' Resets TransactionResult to a success state, then marks it failed if SFTP is unconfigured or
  ''' the upload throws. Returns True only after a completed upload.
  ''' </summary>
  Public Shared Function Send(FileName As String) As Boolean
    TransactionResult.FileName = FileName
    TransactionResult.TransactionTimestamp = DateTime.Now
    TransactionResult.IsSuccessfull = True
    TransactionResult.TransactionError = ""

    ' An empty Host means no connection is attempted at all.
    If Host Is Nothing OrElse Host = "" Then
      Log.Warn("SFTP is not configured. Report not sent.")
      TransactionResult.TransactionError = "SFTP is not configured. Report not sent."
      TransactionResult.IsSuccessfull = False
      Return False
    End If

    Dim sftpClient As New SftpClient(Host, Port, User, Password)
    Dim Source As FileStream = System.IO.File.OpenRead(FileName)

    Try
      Log.Info($"Sending file {FileName} by SFTP({Host},{Port},{User},***)")
      sftpClient.Connect
      ' Only the file name is kept, so the file lands in the SFTP session's starting directory on
      ' the server.
      sftpClient.UploadFile(Source, Path.GetFileName(FileName))
      sftpClient.Disconnect
      Return True
    Catch ex As Exception
      Log.Error($"ERROR Sending file {FileName} by SFTP({Host},{Port},{User},***). Cause: {ex.Message}")
      TransactionResult.TransactionError = $"ERROR Sending file {FileName} by SFTP({Host},{Port},{User},***). Cause: {ex.Message}"
      TransactionResult.IsSuccessfull = False
      Return False
    Finally
      sftpClient.Disconnect
      Source.Close()
    End Try
  End Function

  ''' <summary>
  ''' Builds a file named "em" plus the current local time as yyyyMMdd_HHmmss, placed in the
  ''' installation's ReportPath. The range runs from ReportDaysSummary days ago up to now; for
  ''' example, a value of 7 covers the last seven days. ReportDetailed chooses which export format
  ''' is used.
  ''' </summary>
  Public Shared Function TestReporting() As ReportingResult
    Dim FileName As String = IO.Path.Combine(MyInstall.ReportPath, $"em{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.csv")
    If MyInstall.ReportDetailed Then
      GenerateDetailedTransactions(FileName, DateTime.Now.AddDays(-MyInstall.ReportDaysSummary), DateTime.Now)
    Else
      GenerateTransactions(FileName, DateTime.Now.AddDays(-MyInstall.ReportDaysSummary), DateTime.Now)
    End If
    Send(FileName)
    Return TransactionResult
  End Function

End Class
