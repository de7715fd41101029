Imports System.IO
Imports BriroRo
Imports DataStore.Models
Imports Microsoft.Data.Sqlite

''' <summary>
''' A temporary database made from the program's schema.sql plus the given rows, set as the
''' program's database.
''' </summary>
Public Module TestDatabase
    Public Function Create(Folder As String, Rows As String) As String
        Dim File = Path.Combine(Folder, "punts.db")
        Using Db As New SqliteConnection($"Data Source={File};Pooling=False")
            Db.Open()
            Using Cmd = Db.CreateCommand()
                Cmd.CommandText = New StreamReader(GetType(DbMigrations).Assembly.GetManifestResourceStream("DataStore.schema.sql")).ReadToEnd() & Rows
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        puntsContext.SqliteConnectionString = $"Data Source={File}"
        Return File
    End Function

    ''' <summary>
    ''' Drops the loaded installations, and the clock's calls to them and their balancers, right
    ''' before a test loads its own; an earlier installation's balancers still called by its meters
    ''' or points then find the new one.
    ''' </summary>
    Public Sub ForgetInstallations()
        For Each Field In GetType(Clock).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            If GetType([Delegate]).IsAssignableFrom(Field.FieldType) Then Field.SetValue(Nothing, Nothing)
        Next
        InstallationsManager.Installations.Clear()
    End Sub
End Module
