Imports System.IO
Imports System.Data.SqlServerCe

''' <summary>
''' Shared helpers that assemble SQL text by joining caller-supplied fragments and run it on a SQL
''' Server Compact connection; each query helper points the passed command at the passed connection
''' before executing, so one command object can be reused across calls.
''' </summary>
Public NotInheritable Class sqlcommon

    ''' <summary>
    ''' Creates an empty database only when no file exists at the path; an existing file is left
    ''' untouched and still yields True, so True means "no creation error" rather than "a new file
    ''' was made". False comes only from CreateDatabase throwing.
    ''' </summary>
    Public Shared Function DB_Create(ByVal filename As String, ByVal password As String) As Boolean
        Dim sql_conn_string As String
        Dim engine As SqlCeEngine
        Dim ret As Boolean = True

        If Not File.Exists(filename) Then
            sql_conn_string = "data source = " + filename + ";Password=" + password + ";"
            engine = New SqlCeEngine(sql_conn_string)

            ' The engine is disposed in the Finally whether or not creation succeeds.
            Try : engine.CreateDatabase()
            Catch ex As Exception : ret = False
            Finally : engine.Dispose()
            End Try
        End If
        Return (ret)
    End Function

    ''' <summary>
    ''' TrueFalse chooses the action: False closes an open connection and always returns False, so
    ''' the result reports the requested state rather than success; True returns at once if the
    ''' connection is already open, without changing its connection string.
    ''' </summary>
    Public Shared Function DB_Open(ByRef sql_connection As SqlCeConnection, ByVal TrueFalse As Boolean, Optional ByVal filename As String = "", Optional ByVal password As String = "") As Boolean
        Dim sql_conn_string As String
        If TrueFalse = False Then
            If (sql_connection.State = ConnectionState.Open) Then
                sql_connection.Close()
            End If
            Return (False)
        ElseIf (TrueFalse = True) Then
            If (sql_connection.State = ConnectionState.Open) Then
                Return (True)
            Else
                ' A missing file only raises a message box; the code still sets the connection
                ' string and tries Open, whose failure brings a second message box and a False
                ' result.
                If Not File.Exists(filename) Then
                    MsgBox("Cannot find Database")
                End If
                sql_connection.ConnectionString = "data source = " + filename + ";Password=" + password + ";"
                Try : sql_connection.Open()
                Catch ex As Exception
                    MsgBox("Cannot open sql connection " + filename + " Reason " + ex.Message)
                    Return (False)
                End Try
                Return (True)
            End If
        End If
    End Function


    ''' <summary>
    ''' Reads only the first matching row and returns its columns in result as one string, each
    ''' value right-trimmed and joined by tabs; e.g. a row ("Ann  ", 42) gives "Ann" &amp; vbTab
    ''' &amp; "42". Because result is emptied first, no match leaves it "". The Boolean from Read
    ''' converts to Integer, so the return is -1 when a row was found and 0 when none was found or
    ''' the query threw.
    ''' </summary>
    Public Shared Function Get_Text_Generic(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal columnlist As String, ByVal table As String, ByVal searchcondition As String, ByRef result As String) As Integer
        Dim reader As System.Data.Common.DbDataReader
        Dim ret As Integer
        Dim i As Integer

        result = ""
        'create reader
        sql_command.CommandText = "SELECT " & columnlist & " FROM " & table & " WHERE " & searchcondition

        sql_command.Connection = sql_connection
        Try
            reader = sql_command.ExecuteReader
        Catch ex As Exception
            Return (False)
        End Try

        ret = reader.Read
        If ret Then
            For i = 0 To reader.FieldCount - 1
                result = result + RTrim(reader(i).ToString) + vbTab
            Next
            result = result.Substring(0, result.Length - 1)
        End If
        ' Closing the reader here frees the connection for the next command on it.
        reader.Close()
        Return (ret)
    End Function

    ''' <summary>
    ''' Builds UPDATE table SET columnlist=value WHERE searchcondition, so columnlist names one
    ''' column and value must already be a SQL literal, e.g. value "'abc'" gives SET name='abc'. The
    ''' Boolean "at least one row changed" becomes -1 as an Integer, and 0 means no row matched or
    ''' the command threw.
    ''' </summary>
    Public Shared Function Set_Text_Generic(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal columnlist As String, ByVal table As String, ByVal searchcondition As String, ByRef value As String) As Integer
        Dim result As Boolean
        sql_command.CommandText = "UPDATE " & table & " SET " & columnlist & "=" & value & " WHERE " & searchcondition
        sql_command.Connection = sql_connection
        Try
            result = (sql_command.ExecuteNonQuery() <> 0)
        Catch ex As Exception
            result = False
        End Try
        Return (result)
    End Function

    ''' <summary>
    ''' Returns COUNT(columnname); e.g. tablename "readings", columnname "*", where "value&gt;0"
    ''' runs SELECT COUNT(*) FROM readings WHERE value&gt;0. Any exception returns -1, which no real
    ''' count can be, so callers can tell an error from zero.
    ''' </summary>
    Public Shared Function Count(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal tablename As String, ByVal columnname As String, Optional ByVal where As String = "") As Long
        Dim result As Long
        Dim reader As SqlCeDataReader
        ' The WHERE keyword is added only for a non-empty filter, so an empty where counts over
        ' the whole table.
        If where <> "" Then where = " WHERE " & where
        sql_command.CommandText = "SELECT COUNT(" & columnname & ") FROM " & tablename & where
        sql_command.Connection = sql_connection

        Try
            reader = sql_command.ExecuteReader
            reader.Read()
            result = reader(0)
            reader.Close()
        Catch ex As Exception
            Return (-1)
        End Try
        Return (result)
    End Function

    ''' <summary>
    ''' WHERE is always emitted, so where must hold a condition. True only when at least one row was
    ''' removed; "nothing matched" and "command failed" both give False.
    ''' </summary>
    Public Shared Function Delete(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal tablename As String, ByVal where As String) As Boolean
        Dim result As Boolean
        sql_command.CommandText = "DELETE FROM " & tablename & " WHERE " & where
        sql_command.Connection = sql_connection
        Try
            result = (sql_command.ExecuteNonQuery() <> 0)
        Catch ex As Exception
            Return (False)
        End Try
        Return (result)
    End Function

    ''' <summary>
    ''' columnnames and values are comma lists placed inside the parentheses, with text already
    ''' quoted, e.g. "object,data" and "'x','1,2'". True when the insert affected a row.
    ''' </summary>
    Public Shared Function Add_To_Table(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal tablename As String, ByVal columnnames As String, ByVal values As String) As Boolean
        Dim result As Boolean
        sql_command.CommandText = "INSERT INTO " & tablename & " (" & columnnames & ") VALUES (" & values & ")"
        sql_command.Connection = sql_connection
        Try
            result = (sql_command.ExecuteNonQuery() <> 0)
        Catch ex As Exception
            Return (False)
        End Try
        Return (result)
    End Function

    ''' <summary>
    ''' setdata is a whole SET list such as "a=1,b='x'", so several columns can change in one call;
    ''' True only when a row matched.
    ''' </summary>
    Public Shared Function Edit_Table(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal tablename As String, ByVal setdata As String, ByVal wheredata As String) As Boolean
        Dim result As Boolean
        sql_command.CommandText = "UPDATE " & tablename & " SET " & setdata & " WHERE " & wheredata
        sql_command.Connection = sql_connection
        Try
            result = (sql_command.ExecuteNonQuery() <> 0)
        Catch ex As Exception
            Return (False)
        End Try
        Return (result)
    End Function

    ''' <summary>
    ''' Copies every row of SELECT colorder FROM tablename, with optional WHERE then ORDER BY, into
    ''' array column-first as array(col, row) and reports the size through cols and rows. The caller
    ''' must supply an array already large enough, since nothing here resizes it.
    ''' </summary>
    Public Shared Function Get_Table(ByRef sql_connection As SqlCeConnection, ByRef sql_command As SqlCeCommand, ByVal filename As String, ByVal password As String, ByVal tablename As String, ByRef array(,) As String, ByRef cols As Integer, ByRef rows As Integer, Optional ByVal orderby As String = "", Optional ByVal colorder As String = "*", Optional ByVal where As String = "") As Boolean
        Dim col As Integer
        Dim row As Integer
        Dim Reader As System.Data.Common.DbDataReader = Nothing

        row = 0
        ' result starts at -1, which counts as True in the If test, and becomes 0 only when
        ' ExecuteReader throws; on return it converts to True for success and False for failure.
        Dim result As Integer = -1

        sql_command.CommandText = "SELECT " + colorder + " FROM " + tablename
        If where <> "" Then
            sql_command.CommandText = sql_command.CommandText + " WHERE " & where
        End If
        If orderby <> "" Then
            sql_command.CommandText = sql_command.CommandText + " ORDER BY " & orderby
        End If
        sql_command.Connection = sql_connection
        Try
            Reader = sql_command.ExecuteReader()
        Catch ex As Exception
            result = 0
        End Try

        ' if no error, then copy the table into an array
        If result Then
            ' col restarts at 0 on each row and ends equal to FieldCount, which becomes cols; with
            ' no rows both rows and cols come out 0.
            While (Reader.Read)
                col = 0
                While col < Reader.FieldCount
                    array(col, row) = Reader(col).ToString
                    col = col + 1
                End While
                row = row + 1
            End While
            Reader.Close()
            ' rows and cols are assigned only on success; after a failed query they keep whatever
            ' the caller passed in.
            rows = row
            cols = col
        End If

        Return (result)
    End Function


End Class
