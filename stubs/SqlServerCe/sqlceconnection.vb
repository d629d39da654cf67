' Stand-in for System.Data.SqlServerCe.SqlCeConnection (SQL Server Compact), on SQLite through Mono.Data.Sqlite.
' The password in the connection string is not used, and a file that does not exist fails to open
' instead of being created, as with SQL Server Compact.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection

        Friend ReadOnly sqlite As New SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String = ""

        Public ReadOnly Property State As ConnectionState
            Get
                Return sqlite.State
            End Get
        End Property

        Public Sub Open()
            sqlite.ConnectionString = "Data Source=" & filepath(ConnectionString) & ";FailIfMissing=True"
            sqlite.Open()
        End Sub

        Public Sub Close()
            sqlite.Close()
        End Sub

        ' The file named by "data source" in the connection string, with the device's \ made this system's separator.
        Friend Shared Function filepath(ByVal connectionString As String) As String
            For Each part As String In connectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim.ToLower = "data source" Then
                    Return pair(1).Trim.Replace("\"c, Path.DirectorySeparatorChar)
                End If
            Next
            Return ""
        End Function

    End Class

End Namespace
