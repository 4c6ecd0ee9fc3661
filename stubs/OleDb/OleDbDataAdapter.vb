' Stand-in for System.Data.OleDb.OleDbDataAdapter and OleDbCommandBuilder (the Access engine is
' not available on Mono): fills DataTables from SQLite and writes their changes back by the
' table's primary key, over Mono.Data.Sqlite.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            SelectCommand = New OleDbCommand(sql, conn)
        End Sub

        ''' <summary>Appends the rows; sets no primary key on the table.</summary>
        Public Function Fill(ByVal table As DataTable) As Integer
            Return SelectCommand.Fill(table)
        End Function

        ''' <summary>
        ''' What the command builder's commands do, for the one table of the SELECT: an added row is
        ''' INSERTed without the AutoNumber key, so SQLite numbers it; a changed row UPDATEs its
        ''' changed columns and a deleted row is DELETEd, both found by the primary key alone. As
        ''' with OleDb, a row that matches nothing stops the update with DBConcurrencyException,
        ''' and every row written is accepted.
        ''' </summary>
        Public Function Update(ByVal table As DataTable) As Integer
            ' Like Fill (and DbDataAdapter), a closed connection is opened for the update and closed again.
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = conn.Sqlite.State = ConnectionState.Closed
            If wasClosed Then conn.Open()
            Try
                Return WriteRows(table, conn)
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function

        Private Function WriteRows(ByVal table As DataTable, ByVal conn As OleDbConnection) As Integer
            Dim name As String = Regex.Match(SelectCommand.CommandText, "\bfrom\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim key As String = Nothing
            Dim autoNumber As Boolean = False
            Using cmd As New SqliteCommand("SELECT p.name, m.sql FROM sqlite_master m, pragma_table_info(m.name) p " &
                                           "WHERE m.type = 'table' AND m.name = @t COLLATE NOCASE AND p.pk = 1", conn.Sqlite)
                cmd.Parameters.AddWithValue("@t", name)
                Using r = cmd.ExecuteReader()
                    If r.Read() Then
                        key = r.GetString(0)
                        autoNumber = r.GetString(1).ToUpperInvariant().Contains("AUTOINCREMENT")
                    End If
                End Using
            End Using

            Dim done As Integer = 0
            Dim rows(table.Rows.Count - 1) As DataRow
            table.Rows.CopyTo(rows, 0)
            For Each row As DataRow In rows
                Dim cmd As New OleDbCommand("", conn)
                Dim cols As New List(Of String)
                Dim marks As New List(Of String)
                Select Case row.RowState
                    Case DataRowState.Added
                        For Each col As DataColumn In table.Columns
                            If Not (autoNumber AndAlso String.Equals(col.ColumnName, key, StringComparison.OrdinalIgnoreCase)) Then
                                cols.Add("[" & col.ColumnName & "]")
                                marks.Add("?")
                                cmd.Parameters.AddWithValue("?", row(col))
                            End If
                        Next
                        cmd.CommandText = "INSERT INTO [" & name & "] (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", marks) & ")"
                    Case DataRowState.Modified
                        For Each col As DataColumn In table.Columns
                            If Not Object.Equals(row(col, DataRowVersion.Original), row(col)) Then
                                cols.Add("[" & col.ColumnName & "] = ?")
                                cmd.Parameters.AddWithValue("?", row(col))
                            End If
                        Next
                        cmd.Parameters.AddWithValue("?", row(key, DataRowVersion.Original))
                        If cols.Count > 0 Then cmd.CommandText = "UPDATE [" & name & "] SET " & String.Join(", ", cols) & " WHERE [" & key & "] = ?"
                    Case DataRowState.Deleted
                        cmd.Parameters.AddWithValue("?", row(key, DataRowVersion.Original))
                        cmd.CommandText = "DELETE FROM [" & name & "] WHERE [" & key & "] = ?"
                End Select
                If cmd.CommandText <> "" Then
                    Dim n As Integer = cmd.ExecuteNonQuery()
                    If n = 0 Then Throw New DBConcurrencyException("Concurrency violation: the command affected 0 of the expected 1 records.", Nothing, {row})
                    done += n
                End If
                row.AcceptChanges()
            Next
            Return done
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The adapter writes its changes itself (see OleDbDataAdapter.Update), so the builder only
    ''' has to exist. Its adapter may be Nothing or have no SelectCommand.
    ''' </summary>
    Public Class OleDbCommandBuilder
        Public Sub New(ByVal adapter As OleDbDataAdapter)
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

End Namespace
