' Stand-in for System.Data.SqlServerCe.SqlCeCommand and its Parameters (SQL Server Compact), on SQLite
' through Mono.Data.Sqlite. Where SQLite differs, the command does what SQL Server Compact did:
' - a reader is read to the end at once (SqlCeDataReader), so one left open never blocks the next command;
' - text compares ignore case: a quoted literal or @parameter after =, <>, <, >, <= or >= gets COLLATE NOCASE;
' - a literal holding a date and time in the culture's general format (Date.ToString) is written as
'   'yyyy-MM-dd HH:mm:ss', so that it sorts and compares as the dates SQL Server Compact kept;
' - INFORMATION_SCHEMA.COLUMNS is answered from the tables' declared columns;
' - CREATE and ALTER return 0, and ALTER COLUMN (only ever a wider nvarchar) does nothing, SQLite
'   keeping any length of text in any column.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeCommand

        Private Shared ReadOnly comparedoperand As New Regex("((?:<>|!=|<=|>=|=|<|>)\s*)?('(?:[^']|'')*'|@\w+)")
        Private Shared ReadOnly informationschema As New Regex("\bINFORMATION_SCHEMA\.COLUMNS\b", RegexOptions.IgnoreCase)
        Private Const schemacolumns As String = "(SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME, " & _
            "CASE WHEN p.type LIKE '%char(%' THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH " & _
            "FROM sqlite_master AS m, pragma_table_info(m.name) AS p WHERE m.type = 'table')"
        Private Shared ReadOnly ddl As New Regex("^\s*(CREATE|ALTER)\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly altercolumn As New Regex("^\s*ALTER\s+TABLE\s+\S+\s+ALTER\s+COLUMN\b", RegexOptions.IgnoreCase)

        Public Property Connection As SqlCeConnection
        Public Property CommandText As String = ""
        Public ReadOnly Property Parameters As New SqlCeParameterCollection

        Public Function ExecuteNonQuery() As Integer
            If altercolumn.IsMatch(CommandText) Then Return 0
            Using command As SqliteCommand = sqlitecommand()
                Dim rows As Integer = command.ExecuteNonQuery()
                If ddl.IsMatch(CommandText) Then Return 0
                Return rows
            End Using
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Using command As SqliteCommand = sqlitecommand()
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Return New SqlCeDataReader(reader)
                End Using
            End Using
        End Function

        Private Function sqlitecommand() As SqliteCommand
            Dim sql As String = comparedoperand.Replace(CommandText, AddressOf translate)
            sql = informationschema.Replace(sql, schemacolumns)
            Dim command As New SqliteCommand(sql, Connection.sqlite)
            For Each parameter As KeyValuePair(Of String, Object) In Parameters.items
                command.Parameters.AddWithValue(parameter.Key, parameter.Value)
            Next
            Return command
        End Function

        Private Shared Function translate(ByVal operand As Match) As String
            Dim text As String = operand.Groups(2).Value
            Dim stamp As Date
            If text.StartsWith("'") AndAlso Date.TryParseExact(text.Substring(1, text.Length - 2), _
                    CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns("G"c), CultureInfo.CurrentCulture, DateTimeStyles.None, stamp) Then
                text = "'" & stamp.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            If operand.Groups(1).Success Then Return operand.Groups(1).Value & text & " COLLATE NOCASE"
            Return text
        End Function

    End Class

    Public Class SqlCeParameterCollection

        Friend ReadOnly items As New List(Of KeyValuePair(Of String, Object))

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            items.Add(New KeyValuePair(Of String, Object)(parameterName, value))
        End Sub

        Public Sub Clear()
            items.Clear()
        End Sub

    End Class

End Namespace
