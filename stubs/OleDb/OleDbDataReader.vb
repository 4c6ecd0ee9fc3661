' Stand-in for System.Data.OleDb.OleDbDataReader (the Access engine is not available on Mono):
' the rows of one query, read from SQLite (Mono.Data.Sqlite) when the command runs.
Imports System.Collections
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' The result is read whole when the command runs, so no SQLite statement stays open: readers
    ''' left unclosed or nested hold no lock, and writes in between commit at once. Every member
    ''' is DataTableReader's over those rows (Item by name is case-insensitive; HasRows can be
    ''' asked before the first Read).
    ''' </summary>
    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly rows As DataTableReader

        Friend Sub New(ByVal table As DataTable)
            rows = table.CreateDataReader()
        End Sub

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return rows(name)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return rows(i)
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return rows.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return rows.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return rows.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return -1
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return rows.Read()
        End Function

        Public Overrides Sub Close()
            rows.Close()
        End Sub

        Public Overrides Function NextResult() As Boolean
            Return False
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Return rows.GetSchemaTable()
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return rows.GetEnumerator()
        End Function

        Public Overrides Function GetName(ByVal i As Integer) As String
            Return rows.GetName(i)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return rows.GetOrdinal(name)
        End Function

        Public Overrides Function GetFieldType(ByVal i As Integer) As Type
            Return rows.GetFieldType(i)
        End Function

        ''' <summary>
        ''' Gives the name of the column's .NET type (such as "String" or "Int32"), as
        ''' DataTableReader does, not the OLE DB type name (such as "DBTYPE_WVARCHAR") that OleDb's
        ''' own reader returns.
        ''' </summary>
        Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
            Return rows.GetDataTypeName(i)
        End Function

        Public Overrides Function GetValue(ByVal i As Integer) As Object
            Return rows.GetValue(i)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return rows.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
            Return rows.IsDBNull(i)
        End Function

        Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
            Return rows.GetBoolean(i)
        End Function

        Public Overrides Function GetByte(ByVal i As Integer) As Byte
            Return rows.GetByte(i)
        End Function

        Public Overrides Function GetBytes(ByVal i As Integer, ByVal offset As Long, ByVal buffer() As Byte, ByVal start As Integer, ByVal length As Integer) As Long
            Return rows.GetBytes(i, offset, buffer, start, length)
        End Function

        Public Overrides Function GetChar(ByVal i As Integer) As Char
            Return rows.GetChar(i)
        End Function

        Public Overrides Function GetChars(ByVal i As Integer, ByVal offset As Long, ByVal buffer() As Char, ByVal start As Integer, ByVal length As Integer) As Long
            Return rows.GetChars(i, offset, buffer, start, length)
        End Function

        Public Overrides Function GetDateTime(ByVal i As Integer) As Date
            Return rows.GetDateTime(i)
        End Function

        Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
            Return rows.GetDecimal(i)
        End Function

        Public Overrides Function GetDouble(ByVal i As Integer) As Double
            Return rows.GetDouble(i)
        End Function

        Public Overrides Function GetFloat(ByVal i As Integer) As Single
            Return rows.GetFloat(i)
        End Function

        Public Overrides Function GetGuid(ByVal i As Integer) As Guid
            Return rows.GetGuid(i)
        End Function

        Public Overrides Function GetInt16(ByVal i As Integer) As Short
            Return rows.GetInt16(i)
        End Function

        Public Overrides Function GetInt32(ByVal i As Integer) As Integer
            Return rows.GetInt32(i)
        End Function

        Public Overrides Function GetInt64(ByVal i As Integer) As Long
            Return rows.GetInt64(i)
        End Function

        Public Overrides Function GetString(ByVal i As Integer) As String
            Return rows.GetString(i)
        End Function
    End Class

End Namespace
