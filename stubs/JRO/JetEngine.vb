' Stand-in for the JRO interop assembly (Jet Replication Objects), over SQLite: compacting a
' database file is SQLite's VACUUM INTO a new file.
Imports System
Imports System.IO
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace JRO

    Public Interface IJetEngine
        Sub CompactDatabase(ByVal SourceConnection As String, ByVal Destconnection As String)
    End Interface

    Public Interface JetEngine
        Inherits IJetEngine
    End Interface

    Public Class JetEngineClass
        Implements JetEngine

        ''' <summary>Writes a compacted copy of the source file; the destination must not exist yet, as with Jet.</summary>
        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal Destconnection As String) Implements IJetEngine.CompactDatabase
            Dim target As String = Jet.DataSource(Destconnection)
            If File.Exists(target) Then Throw New IOException("Database already exists: " & target)
            Using source As SqliteConnection = Jet.OpenFile(Jet.DataSource(SourceConnection))
                Using command As SqliteCommand = source.CreateCommand()
                    command.CommandText = "VACUUM INTO ?"
                    command.Parameters.Add(Jet.Parameter(Path.GetFullPath(target)))
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class

End Namespace
