' Stand-in for System.Data.SqlServerCe.SqlCeEngine and RepairOption (SQL Server Compact), for SQLite files.

Imports System.IO

Namespace System.Data.SqlServerCe

    Public Enum RepairOption
        DeleteCorruptedRows
    End Enum

    Public Class SqlCeEngine

        Private ReadOnly connectionstring As String

        Public Sub New(ByVal connectionString As String)
            Me.connectionstring = connectionString
        End Sub

        ' An empty file is an empty SQLite database. A file that is there already is an error.
        Public Sub CreateDatabase()
            Dim newfile As New FileStream(SqlCeConnection.filepath(connectionstring), FileMode.CreateNew)
            newfile.Close()
        End Sub

        ' SQLite has no repair of this kind: the file is left as it is.
        Public Sub Repair(ByVal connectionString As String, ByVal options As RepairOption)
        End Sub

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
