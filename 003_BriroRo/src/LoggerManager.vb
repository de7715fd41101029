' Configures NLog from a log file path, a level name and an optional TCP endpoint, and deletes
' dated log files once they pass a retention window. Start builds console, file and optional
' network rules that all share one minimum level, activates them, and then stores the shared
' logger. Start also records the folder that Clear later scans, so Start must run before Clear.
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports System.IO
Imports System.Linq


Public Class LoggerManager
    ''' <summary>
    ''' Retention in days used by Clear; it is independent of the file target's MaxArchiveDays.
    ''' </summary>
    Private Const LOGGER_DAYS As Integer = 15
    Private Shared _LogPath As String
    ''' <summary>
    ''' Folder prefix set by Start and read by Clear; while it is unset, Clear finds no directory
    ''' and returns at once.
    ''' </summary>
    Friend Shared Property LogPath() As String
        Get
            LogPath = _LogPath
        End Get
        Set(ByVal value As String)
            _LogPath = value
        End Set
    End Property

    Public Shared Sub Start(ByVal LoggerFile As String, ByVal Level As String, ByVal Ip As String, ByVal Port As String)


        'Logger settings

        Dim loggerConfig As New LoggingConfiguration()

        ' Text before the first "$" becomes the folder Clear scans, e.g. "logs/${shortdate}.log"
        ' gives "logs/"; without "$" it is the file's folder.
        Dim i As Integer = LoggerFile.IndexOf("$")
        ' Without a placeholder, drop the file name and keep its folder with the trailing
        ' separator: "logs/app.log" has length 12 and the name has length 7, so i is 5 and LogPath
        ' is "logs/".
        If i < 0 Then i = LoggerFile.Length - Path.GetFileName(LoggerFile).Length
        LogPath = LoggerFile.Substring(0, i)


        Dim R As LoggingRule

        ' Step 2. Create targets 
        Dim logconsole As New ColoredConsoleTarget("console")
        logconsole.Layout = "${date} ${level}: ${message}"


        ' Step 4. Define rules
        loggerConfig.AddTarget(logconsole)
        ' Only "trace", "info" and "warn" select their own level; any other value, such as
        ' "debug", falls back to Error, and each target repeats this mapping.
        Select Case Level
            Case "trace"
                R = New LoggingRule("*", LogLevel.Trace, logconsole)
            Case "info"
                R = New LoggingRule("*", LogLevel.Info, logconsole)
            Case "warn"
                R = New LoggingRule("*", LogLevel.Warn, logconsole)
            Case Else
                R = New LoggingRule("*", LogLevel.Error, logconsole)
        End Select
        loggerConfig.LoggingRules.Add(R)

        Dim logfile As New FileTarget("file")
        logfile.Layout = "${date} ${level}: ${message}"
        logfile.CreateDirs = True
        logfile.MaxArchiveDays = 7
        logfile.FileName = Path.GetFullPath(LoggerFile)

        loggerConfig.AddTarget(logconsole)
        Select Case Level
            Case "trace"
                R = New LoggingRule("*", LogLevel.Trace, logfile)
            Case "info"
                R = New LoggingRule("*", LogLevel.Info, logfile)
            Case "warn"
                R = New LoggingRule("*", LogLevel.Warn, logfile)
            Case Else
                R = New LoggingRule("*", LogLevel.Error, logfile)
        End Select
        loggerConfig.LoggingRules.Add(R)

        ' The network target is added only when an address is given; Port is used as passed.
        If Ip <> "" Then

            Dim logtcp As New NetworkTarget("network")
            logtcp.Layout = "${date} ${level}: ${message}${newline}"
            logtcp.Address = $"tcp://{Ip}:{Port}"

            loggerConfig.AddTarget(logtcp)
            Select Case Level
                Case "trace"
                    R = New LoggingRule("*", LogLevel.Trace, logtcp)
                Case "info"
                    R = New LoggingRule("*", LogLevel.Info, logtcp)
                Case "warn"
                    R = New LoggingRule("*", LogLevel.Warn, logtcp)
                Case Else
                    R = New LoggingRule("*", LogLevel.Error, logtcp)
            End Select
            loggerConfig.LoggingRules.Add(R)
        End If

        ' Step 5. Activate the configuration
        LogManager.Configuration = loggerConfig

        ' Fetched after the configuration is activated, so the shared logger writes through these
        ' rules.
        Common.Log = LogManager.GetCurrentClassLogger


    End Sub

    Public Shared Sub Clear()
        'delete log file old

        If Not Directory.Exists(LogPath) Then Exit Sub
        Dim LogFiles As String() = Directory.GetFiles(LogPath, "*.log")

        For i As Integer = 0 To LogFiles.Count - 1
            Dim fn As String = Left(Path.GetFileName(LogFiles(i)), 10)
            ' The first ten characters of the name are compared as text with the cutoff in
            ' yyyy-MM-dd form, so date-prefixed files older than 15 days sort lower and are
            ' deleted.
            If fn < Date.Now.AddDays(-LOGGER_DAYS).ToString("yyyy-MM-dd") Then
                File.Delete(LogFiles(i))
            End If
        Next

    End Sub

End Class
