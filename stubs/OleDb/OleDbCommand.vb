' Stand-in for System.Data.OleDb.OleDbCommand and OleDbParameterCollection (the Access engine is
' not available on Mono): runs the program's Jet SQL on SQLite, over Mono.Data.Sqlite.
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            CommandText = sql
            Connection = conn
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim rows As New DataTable
            Fill(rows)
            Return New OleDbDataReader(rows)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd = ToSqlite()
                Dim valore As Object = cmd.ExecuteScalar()
                If TypeOf valore Is String Then Return Replace(valore, NulSalvato, vbNullChar)
                Return valore
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Appends the rows of the query to the table, as OleDb's Fill does: no primary key,
        ''' AutoIncrement or AllowDBNull False is set on the columns.
        ''' </summary>
        Friend Function Fill(ByVal table As DataTable) As Integer
            Dim prima As Integer = table.Rows.Count
            Using cmd = ToSqlite(), adapter As New SqliteDataAdapter(cmd)
                Dim n As Integer = adapter.Fill(table)
                For r As Integer = prima To table.Rows.Count - 1
                    For Each col As DataColumn In table.Columns
                        Dim valore = table.Rows(r)(col)
                        If TypeOf valore Is String AndAlso CStr(valore).Contains(NulSalvato) Then
                            table.Rows(r)(col) = Replace(valore, NulSalvato, vbNullChar)
                            table.Rows(r).AcceptChanges()
                        End If
                    Next
                Next
                Return n
            End Using
        End Function

        ''' <summary>
        ''' Mono.Data.Sqlite reads text only up to its first NUL character, while Access text (a
        ''' card image kept as one character per byte) may hold NULs: they are stored as this
        ''' private-use character and given back as NUL.
        ''' </summary>
        Friend Const NulSalvato As Char = ChrW(&HE000)

        ''' <summary>
        ''' The SQLite command: the SQL in SQLite's dialect, its n-th "?" bound to the n-th value
        ''' whatever name the value was added with.
        ''' </summary>
        Private Function ToSqlite() As SqliteCommand
            Dim count As Integer
            Dim cmd As New SqliteCommand(JetToSqlite(CommandText, count), Connection.Sqlite)
            For i As Integer = 0 To Math.Min(count, Parameters.Values.Count) - 1
                Dim valore As Object = Parameters.Values(i)
                If TypeOf valore Is String Then valore = Replace(valore, vbNullChar, NulSalvato)
                cmd.Parameters.AddWithValue("@p" & (i + 1), valore)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Rewrites Jet SQL for SQLite: "Delete * from" becomes "DELETE FROM"; outside 'literals'
        ''' and [names], "text" becomes 'text' (so "" is the empty string), True/False become 1/0,
        ''' a space goes between a number and a letter glued to it ("12and"), and the n-th ?
        ''' becomes @pn. Count returns the number of ? found.
        ''' </summary>
        Friend Shared Function JetToSqlite(ByVal sql As String, ByRef count As Integer) As String
            Dim s As String = Regex.Replace(sql, "^\s*delete\s*\*\s*from\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Dim out As New StringBuilder
            Dim i As Integer = 0
            count = 0
            While i < s.Length
                Dim c As Char = s(i)
                Dim j As Integer = i + 1
                If c = "'"c OrElse c = "["c Then
                    j = s.IndexOf(If(c = "'"c, "'"c, "]"c), i + 1) + 1
                    If j = 0 Then j = s.Length
                    out.Append(s, i, j - i)
                ElseIf c = """"c Then
                    j = s.IndexOf(""""c, i + 1) + 1
                    If j = 0 Then j = s.Length + 1
                    out.Append("'").Append(s.Substring(i + 1, j - i - 2).Replace("'", "''")).Append("'")
                ElseIf c = "?"c Then
                    count += 1
                    out.Append("@p" & count)
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                        j += 1
                    End While
                    Dim word As String = s.Substring(i, j - i)
                    If String.Equals(word, "True", StringComparison.OrdinalIgnoreCase) Then
                        word = "1"
                    ElseIf String.Equals(word, "False", StringComparison.OrdinalIgnoreCase) Then
                        word = "0"
                    End If
                    out.Append(word)
                ElseIf Char.IsDigit(c) Then
                    While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    End While
                    out.Append(s, i, j - i)
                    If j < s.Length AndAlso Char.IsLetter(s(j)) Then out.Append(" ")
                Else
                    out.Append(c)
                End If
                i = Math.Min(j, s.Length)
            End While
            Return out.ToString()
        End Function
    End Class

    ''' <summary>The values of a command's ? placeholders, in order; names are ignored.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>Nothing is stored as DBNull.</summary>
        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Values.Add(If(value, DBNull.Value))
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

End Namespace
