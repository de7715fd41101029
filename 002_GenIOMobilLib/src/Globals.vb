Imports System.IO
Imports System.IO.File
Imports System.IO.Path
Imports NLog

Public Module Globals
    Public DefaultTimeout As Integer = 1000
    Public Log As Logger
    Public AppFolder As String 'Support JSON files410 device parameters and Data Base
    Public Language As String
    Public Sub SetEnvironment(ByVal AppStartPath As String, ByVal LanguageId As String)


        'Set Default Folders Used in different Classes
        AppFolder = AppStartPath
        ' Directory.CreateDirectory does nothing when the folder already exists, so SetEnvironment
        ' can run again without error.
        Directory.CreateDirectory(Combine(AppFolder, "boards"))
        Directory.CreateDirectory(Combine(AppFolder, "Parameters"))

        Language = LanguageId

    End Sub


End Module
