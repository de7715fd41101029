Imports System.IO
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
End Module
