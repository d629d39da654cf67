' Stand-in for System.Data.SqlServerCe.SqlCeDataReader (SQL Server Compact). It holds the whole result,
' read when the command ran, so the SQLite statement is already finished: a reader the program leaves
' open blocks neither the next command on the same SqlCeCommand nor another connection to the file.
' Members of DbDataReader the program does not call throw NotSupportedException.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private ReadOnly names() As String
        Private ReadOnly rows As New List(Of Object())
        Private row As Integer = -1
        Private closed As Boolean

        Friend Sub New(ByVal reader As SqliteDataReader)
            ReDim names(reader.FieldCount - 1)
            For i As Integer = 0 To reader.FieldCount - 1
                names(i) = reader.GetName(i)
            Next
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
            Loop
        End Sub

        Public Overrides Function Read() As Boolean
            row += 1
            Return row < rows.Count
        End Function

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return names.Length
            End Get
        End Property

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return rows(row)(ordinal)
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        ''' <summary>
        ''' Matches names ignoring case and gives -1 for a name that is not in the result, where
        ''' SqlCeDataReader throws IndexOutOfRangeException; Item(name) then fails only when it
        ''' indexes the row array with -1.
        ''' </summary>
        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return Array.FindIndex(names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Only sets the flag: Read, GetValue and Item keep working on the held rows afterwards,
        ''' where SqlCeDataReader throws InvalidOperationException once it is closed.
        ''' </summary>
        Public Overrides Sub Close()
            closed = True
        End Sub

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return closed
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Function NextResult() As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
