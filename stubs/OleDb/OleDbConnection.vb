' Stand-in for System.Data.OleDb.OleDbConnection (the Access engine is not available on Mono):
' opens the SQLite file named by "Data Source=" in the connection string, over Mono.Data.Sqlite.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        ''' <summary>The SQLite connection that commands and adapters run on.</summary>
        Friend ReadOnly Sqlite As SqliteConnection

        ''' <summary>
        ''' Only Data Source is read; Provider, password and any other key are ignored. The path
        ''' goes to native SQLite, which does not see MONO_IOMAP, so "\" becomes "/" here.
        ''' </summary>
        Public Sub New(ByVal connString As String)
            Dim file As String = Regex.Match(connString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            file = file.Trim().Trim(""""c).Replace("\", "/")
            ' Like Jet, a missing file is an error instead of a new empty database.
            Sqlite = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

End Namespace
