Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports System.IO

''' <summary>
''' Shared helper around one SQL Server Compact connection and one reusable command. Every method
''' builds SQL text by joining its arguments into a string and runs it on that shared command.
''' Failures come back as return values or message boxes rather than exceptions. Because the
''' connection and command are shared, only one reader can be open at a time, and callers must run
''' these methods one after another.
''' </summary>
Public Class SQL

    ' Declared variables
    Friend Shared SQL_Database_Filename As String
    ''' <summary>
    ''' The single connection used by every method; DB_Open replaces its connection string, so
    ''' opening another file closes whichever database was in use.
    ''' </summary>
    Friend Shared SQL_Connection As New SqlCeConnection
    ''' <summary>
    ''' Reused by every query; each method overwrites CommandText and most reassign Connection
    ''' before executing, so a command's text never survives past the next call.
    ''' </summary>
    Friend Shared SQL_Command As New SqlCeCommand

#Region "    DB_Open"

    ''' <summary>
    ''' With TrueFalse False, closes the connection, clears the remembered filename and returns
    ''' False. With True, opens filename with password, or returns True at once if that same file is
    ''' already open, in which case the password is not rechecked. Returns False only when Open
    ''' throws.
    ''' </summary>
    Public Shared Function DB_Open(ByVal TrueFalse As Boolean, Optional ByVal filename As String = "", Optional ByVal password As String = "") As Boolean

        If TrueFalse = False Then
            ' State 1 is ConnectionState.Open.
            If SQL_Connection.State = 1 Then
                SQL_Connection.Close()
            End If
            SQL_Database_Filename = ""
            Return False
        End If

        If TrueFalse = True Then
            If SQL_Connection.State = 1 Then
                ' Same file already open, so the reconnect is skipped.
                If filename = SQL_Database_Filename Then Return True
                SQL_Connection.Close()
            End If
        End If

        ' Stored before the open attempt, so it holds the new name even if opening fails below.
        SQL_Database_Filename = filename

        ' Only a warning; the open is still attempted and any exception it raises is reported by
        ' the Catch.
        If Not System.IO.File.Exists(SQL_Database_Filename) Then
            MsgBox("Cannot find Database")
        End If
        ' For filename C:\data\app.sdf and password pw this gives "data source =
        ' C:\data\app.sdf;Password=pw;". Repair later splits this exact layout on ';' and '=' to
        ' recover the path, so the format must stay in step with it.
        SQL_Connection.ConnectionString = "data source = " & SQL_Database_Filename & ";Password=" & password & ";"
        Try
            SQL_Connection.Open()
        Catch ex As Exception
            MsgBox("Cannot open sql connection " & SQL_Database_Filename & " Reason " & ex.Message)
            Return False
        End Try

        Return True

    End Function

#End Region

#Region "    SQL_Execute"

    ''' <summary>
    ''' Runs a statement that returns no rows; on error shows the message with the SQL text appended
    ''' and returns False instead of throwing.
    ''' </summary>
    Public Shared Function SQL_Execute(ByVal SQLCommandText As String) As Boolean

        Try
            With SQL_Command
                .Connection = SQL_Connection
                .CommandText = SQLCommandText
                .ExecuteNonQuery()
            End With
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & SQLCommandText)
            Return False
        End Try

    End Function

#End Region

#Region "    Get Language Text from Tables"

    ''' <summary>
    ''' Looks up one row by its number column in a table that has one text column per language,
    ''' named "T" plus the code, so code EN reads column TEN. Returns the text with trailing spaces
    ''' trimmed, "N/F" when no row matches, or "" when the query itself fails, for example on an
    ''' unknown table or column.
    ''' </summary>
    Public Shared Function Get_Text(ByVal languagecode As String, ByVal Number As Integer, ByVal Table_Name As String) As String

        Dim tempstring As String = ""
        Dim fieldcount As Integer
        Dim required_language_column = "T" & languagecode
        Dim SQL_DataReader As DbDataReader = Nothing

        SQL_Command.CommandText = "SELECT [number]," & required_language_column & " FROM " & Table_Name & " where number = " & Format(Number, "")
        SQL_Command.Connection = SQL_Connection
        Dim SqlSucceeded As Boolean = True
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            SqlSucceeded = False
        End Try

        If SqlSucceeded = True Then
            Dim HasRow As Boolean = SQL_DataReader.Read()
            fieldcount = SQL_DataReader.FieldCount
            ' The number read back is compared again, so a row whose first field does not equal
            ' Number is treated as not found.
            If HasRow AndAlso Val(SQL_DataReader(0)) = Number Then
                tempstring = SQL_DataReader(1).ToString
            Else
                tempstring = "N/F"
            End If
            SQL_DataReader.Close()
        End If
        Return RTrim(tempstring)
    End Function

#End Region

#Region "   Get an array from a column"

    ''' <summary>
    ''' Reads one column into a caller-supplied array, stopping when the array is full. With
    ''' indexcolumnname, the first selected field is used as the array position, so its values must
    ''' be integers from 0 to array.Length-1. Returns True when fewer rows than array.Length were
    ''' read, and False when the array filled or the query failed; with length 10, 4 rows give True
    ''' and 10 or more give False.
    ''' </summary>
    Public Shared Function Get_Column(ByVal columnname As String, ByVal tablename As String, ByRef array As String(), Optional ByVal indexcolumnname As String = "", Optional ByVal searchcondition As String = "") As Boolean

        Dim SQL_DataReader As DbDataReader = Nothing

        Dim array_index As Integer = 0

        If indexcolumnname <> "" Then
            SQL_Command.CommandText = "SELECT " & indexcolumnname & "," & columnname & " FROM " & tablename
        Else
            SQL_Command.CommandText = "SELECT " & columnname & " FROM " & tablename
        End If

        If searchcondition <> "" Then
            SQL_Command.CommandText &= " WHERE " & searchcondition
        End If
        SQL_Command.Connection = SQL_Connection
        Dim SqlSucceeded As Boolean = True
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return False
        End Try

        ' array_index counts rows read even in indexed mode, where it only limits how many rows
        ' are taken.
        Do While SQL_DataReader.Read = True And array_index < array.Length
            If indexcolumnname <> "" Then
                array(SQL_DataReader(0)) = SQL_DataReader(1).ToString
            Else
                array(array_index) = SQL_DataReader(0).ToString
            End If
            array_index += 1
        Loop
        SQL_DataReader.Close()

        If array_index < array.Length Then Return True
        Return False

    End Function

#End Region

#Region "    Get Generic Entry (Specifiy fields comma delimited)"

    ''' <summary>
    ''' Reads the first matching row of a comma-separated column list into result as tab-separated,
    ''' right-trimmed values. The return is the Boolean from Read converted to Integer, so a found
    ''' row gives -1 and no row or a failed query gives 0. Callers should therefore test for
    ''' nonzero.
    ''' </summary>
    Public Shared Function Get_Text_Generic(ByVal columnlist As String, ByVal table As String, ByVal searchcondition As String, ByRef result As String) As Integer

        Dim columncount As Integer = 1
        result = ""
        Dim rowsfound As Integer
        Dim Data_Reader As DbDataReader

        'return the number of columns there will be.
        If searchcondition = "" Then
            SQL_Command.CommandText = "SELECT " & columnlist & " FROM " & table
        Else
            SQL_Command.CommandText = "SELECT " & columnlist & " FROM " & table & " WHERE " & searchcondition
        End If
        SQL_Command.Connection = SQL_Connection
        Try
            Data_Reader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return 0
        End Try

        ' The column count comes from counting commas, so "id,name,price" yields 3. The list must
        ' use commas only between columns.
        Do While columnlist.Contains(",")
            columnlist = columnlist.Substring(columnlist.IndexOf(",") + 1)
            columncount += 1
        Loop

        rowsfound = Data_Reader.Read

        If rowsfound Then
            For ccount = 0 To columncount - 1
                result &= RTrim(Data_Reader(ccount).ToString) & vbTab
            Next
            ' Drops the final tab so no trailing separator remains.
            result = result.Substring(0, result.Length - 1)
        End If
        Data_Reader.Close()
        Return rowsfound

    End Function

#End Region

#Region "    Get Generic Entry (Specifiy fields comma delimited) multiple "

    ' Returns multiple rows from a search. Rows separated with chr(&h4), columns delimited with tab
    Public Shared Function Get_Text_GenericMulti(ByVal columnlist As String, ByVal table As String, ByVal searchcondition As String, ByRef result As String) As Integer

        Dim columncount As Integer = 1
        Dim rowsfound As Integer
        Dim rowcount As Integer = 0
        Dim Timer As New Stopwatch
        Timer.Reset()
        Timer.Start()
        result = ""

        Dim Data_Reader As DbDataReader

        'return the number of columns there will be.
        SQL_Command.CommandText = "SELECT " & columnlist & " FROM " & table & " WHERE " & searchcondition

        ' The WHERE clause is always appended, so searchcondition must be a non-empty condition
        ' here, unlike in Get_Text_Generic.
        SQL_Command.Connection = SQL_Connection
        Try
            Data_Reader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return 0
        End Try

        Do While columnlist.Contains(",")
            columnlist = columnlist.Substring(columnlist.IndexOf(",") + 1)
            columncount += 1
        Loop

        ' Each row becomes its tab-joined values followed by Chr(4), so the last row also ends
        ' with that separator. Rows (1, a) and (2, b) give 1, tab, a, Chr(4), 2, tab, b, Chr(4),
        ' and the function returns 2. A failed query returns 0.
        Do
            rowsfound = Data_Reader.Read
            If rowsfound Then
                For ccount = 0 To columncount - 1
                    result &= RTrim(Data_Reader(ccount).ToString) & vbTab
                Next
                result = result.Substring(0, result.Length - 1)
                result &= Chr(&H4)
                rowcount += 1
            End If
        Loop While rowsfound
        Data_Reader.Close()

        Timer.Stop()
        Return rowcount

    End Function

#End Region

#Region "    Set Generic Entry (Specifiy field=data)"

    ''' <summary>
    ''' Builds "UPDATE table SET columnlist=value" plus an optional WHERE. The value goes in
    ''' verbatim, so text values must arrive already quoted, for instance via FormatString. The
    ''' affected-row count is narrowed to Boolean and then widened to Integer, so one or more
    ''' updated rows returns -1 and zero rows or an error returns 0.
    ''' </summary>
    Public Shared Function Set_Text_Generic(ByVal columnlist As String, ByVal table As String, ByVal searchcondition As String, ByRef value As String) As Integer

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "UPDATE " & table & " SET " & columnlist & "=" & value
        If searchcondition <> "" Then
            SQL_Command.CommandText &= " WHERE " & searchcondition
        End If
        SQL_Command.Connection = SQL_Connection
        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded
    End Function

#End Region

#Region "   Get Server Property"

    ''' <summary>
    ''' Reads the engine's version string into the array. Unlike the other readers it has no Try, so
    ''' a failing query throws to the caller. Returns True when fewer rows than array.Length were
    ''' read.
    ''' </summary>
    Public Shared Function Get_ServerPropery(ByRef array As String()) As Boolean


        SQL_Command.CommandText = "SELECT SERVERPROPERTY('productversion') as version"
        SQL_Command.Connection = SQL_Connection
        Dim array_index As Integer = 0
        Dim SQL_DataReader = SQL_Command.ExecuteReader()

        Do While SQL_DataReader.Read = True And array_index < array.Length
            array(array_index) = SQL_DataReader(0).ToString
            array_index += 1
        Loop

        If array_index < array.Length Then Return True
        Return False

    End Function

#End Region

#Region "   Get Table Contents"

    ''' <summary>
    ''' Fills array(column, row) with every selected field as text and reports the final column and
    ''' row counts through cols and rows. The array must already be large enough in both dimensions.
    ''' result starts at -1 and becomes 0 only when the query fails, and the Boolean return converts
    ''' it: success gives True, and failure gives False with cols and rows left unchanged.
    ''' </summary>
    Public Shared Function Get_Table(ByVal tablename As String, ByRef array As String(,), ByRef cols As Integer, ByRef rows As Integer, Optional ByVal orderby As String = "", Optional ByVal colorder As String = "*", Optional ByVal where As String = "") As Boolean

        Dim SQL_DataReader As DbDataReader = Nothing
        Dim i As Integer
        Dim row As Integer = 0
        Dim result As Integer = -1

        SQL_Command.CommandText = "SELECT " & colorder & " FROM " & tablename
        If where <> "" Then
            SQL_Command.CommandText &= " WHERE " & where
        End If
        If orderby <> "" Then
            SQL_Command.CommandText &= " ORDER BY " & orderby
        End If

        SQL_Command.Connection = SQL_Connection
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            result = 0
        End Try

        If result <> 0 Then
            Do While SQL_DataReader.Read = True
                i = 0
                Do While i < SQL_DataReader.FieldCount
                    array(i, row) = SQL_DataReader(i).ToString
                    i += 1
                Loop
                row += 1
            Loop
            rows = row
            ' cols is the field count of the last row read; with no rows the loop never runs, so
            ' both rows and cols become 0.
            cols = i
            SQL_DataReader.Close()
        End If

        Return result

    End Function

#End Region

#Region "    Remove Row From Table"

    ''' <summary>
    ''' Deletes rows where columnname equals itemvalue, which is inserted verbatim. Returns True
    ''' when at least one row was removed, and False when none matched or the statement failed.
    ''' </summary>
    Public Shared Function Remove_From_Table(ByVal tablename As String, ByVal columnname As String, ByVal itemvalue As String) As Boolean

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "DELETE FROM " & tablename & " WHERE " & columnname & "=" & itemvalue
        SQL_Command.Connection = SQL_Connection
        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function

#End Region

#Region "    Add Row to Table"

    ''' <summary>
    ''' values must be a ready-made SQL list matching columnnames, with text already quoted; returns
    ''' True when the insert affected a row.
    ''' </summary>
    Public Shared Function Add_To_Table(ByVal tablename As String, ByVal columnnames As String, ByVal values As String) As Boolean

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "INSERT INTO " & tablename & " (" & columnnames & ") VALUES (" & values & ")"
        SQL_Command.Connection = SQL_Connection

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function
#End Region

#Region "   Edit Table"

    ''' <summary>
    ''' setdata is a full SET list such as a=1,b='x', and wheredata is required; returns True when
    ''' any row changed.
    ''' </summary>
    Public Shared Function Edit_Table(ByVal tablename As String, ByVal setdata As String, ByVal wheredata As String) As Boolean

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "UPDATE " & tablename & " SET " & setdata & " WHERE " & wheredata
        SQL_Command.Connection = SQL_Connection

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function

#End Region

#Region "   Create a Table"

    ''' <summary>
    ''' Unlike its neighbours, it does not assign the connection, so it relies on SQL_Command
    ''' already pointing at SQL_Connection from an earlier call. The return is the statement's
    ''' reported count converted to Boolean, or False on error.
    ''' </summary>
    Public Shared Function Create_Table(ByVal tablename As String, ByVal tablefields As String) As Boolean

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "CREATE TABLE " & tablename & " (" & tablefields & ");"

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function

#End Region

#Region "    Delete A Row"

    ''' <summary>
    ''' Follows the same pattern as Remove_From_Table but takes a free-form condition; returns True
    ''' when one or more rows were deleted.
    ''' </summary>
    Public Shared Function Delete(ByVal tablename As String, ByVal where As String) As Boolean
        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "DELETE FROM " & tablename & " WHERE " & where
        SQL_Command.Connection = SQL_Connection

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function

#End Region

#Region "    Delete All Rows"

    ''' <summary>
    ''' Empties the table; an already empty table yields zero affected rows and so returns False.
    ''' </summary>
    Public Shared Function Delete_All(ByVal tablename As String) As Boolean

        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "DELETE FROM " & tablename
        SQL_Command.Connection = SQL_Connection

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function

#End Region

#Region "   Count Rows"

    ''' <summary>
    ''' COUNT(columnname) skips NULLs in that column, while "*" counts every row. Returns -1 when
    ''' the query fails.
    ''' </summary>
    Public Shared Function Count(ByVal tablename As String, ByVal columnname As String, Optional ByVal where As String = "") As Long

        If where <> "" Then
            where = " WHERE " & where
        End If
        Dim numofrows As Long
        Dim SQL_DataReader As DbDataReader
        SQL_Command.CommandText = "SELECT COUNT(" & columnname & ") FROM " & tablename & where
        SQL_Command.Connection = SQL_Connection

        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
            SQL_DataReader.Read()
            numofrows = SQL_DataReader(0)
            SQL_DataReader.Close()
        Catch ex As Exception
            numofrows = -1
        End Try
        Return numofrows

    End Function

#End Region

#Region "    Highest Value in a Column"

    ''' <summary>
    ''' Returns the column's maximum converted to Long. It returns -1 when the query fails, when no
    ''' rows match (MAX yields NULL and converting DBNull throws), or when the value cannot be
    ''' converted to Long. A real maximum of -1 cannot be told apart from these cases.
    ''' </summary>
    Public Shared Function Max(ByVal tablename As String, ByVal columnname As String, Optional ByVal wherecondition As String = "") As Long

        Dim result As Long
        Dim SQL_DataReader As DbDataReader
        Dim ret_value As Boolean = True

        SQL_Command.CommandText = "SELECT MAX(" & columnname & ") FROM " & tablename
        If wherecondition <> "" Then
            SQL_Command.CommandText &= " WHERE " & wherecondition
        End If
        SQL_Command.Connection = SQL_Connection
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return -1
        End Try

        ' ret_value is still True here, so this block always runs.
        If ret_value = True Then
            ret_value = SQL_DataReader.Read()
            Try
                result = SQL_DataReader(0)
            Catch ex2 As Exception
                Return (-1)
            Finally
                SQL_DataReader.Close()
            End Try
        End If
        Return (result)

    End Function

#End Region

#Region "    Lowest Value in a Column"

    ''' <summary>
    ''' Mirrors Max using MIN: returns -1 on failure, when no rows match, or when the value cannot
    ''' be converted.
    ''' </summary>
    Public Shared Function Min(ByVal tablename As String, ByVal columnname As String, Optional ByVal wherecondition As String = "") As Long

        Dim result As Long
        Dim SQL_DataReader As DbDataReader
        Dim ret_value As Boolean

        SQL_Command.CommandText = "SELECT MIN(" & columnname & ") FROM " & tablename
        If wherecondition <> "" Then
            SQL_Command.CommandText &= " WHERE " & wherecondition
        End If
        SQL_Command.Connection = SQL_Connection
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return -1
        End Try

        ret_value = SQL_DataReader.Read()
        Try
            result = SQL_DataReader(0)
        Catch ex2 As Exception
            Return (-1)
        Finally
            SQL_DataReader.Close()
        End Try

        Return (result)

    End Function

#End Region

#Region "   Insert new page into table"

    ''' <summary>
    ''' Adds a column, for example with datatype nvarchar(50). The return is the statement's
    ''' reported count converted to Boolean, or False on error.
    ''' </summary>
    Public Shared Function Insert_Column(ByVal tablename As String, ByVal columnname As String, ByVal datatype As String) As Boolean
        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "ALTER TABLE " & tablename & " ADD " & columnname & " " & datatype
        SQL_Command.Connection = SQL_Connection

        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded

    End Function
#End Region

#Region "    Get Length of Column Data Field"

    ''' <summary>
    ''' Queries INFORMATION_SCHEMA for the declared character length. Returns -1 when the table or
    ''' column does not exist, because Read finds no row and reading field 0 throws. It also returns
    ''' -1 when the column has no character length, since that field is then NULL.
    ''' </summary>
    Public Shared Function Get_Column_Max_Length(ByVal tablename As String, ByVal columnname As String) As Long

        Dim result As Long
        Dim SQL_DataReader As DbDataReader
        Dim ret_value As Boolean

        SQL_Command.CommandText = "select CHARACTER_MAXIMUM_LENGTH from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='" & tablename & "' And COLUMN_NAME='" & columnname & "'"
        SQL_Command.Connection = SQL_Connection
        Try
            SQL_DataReader = SQL_Command.ExecuteReader()
        Catch ex As Exception
            Return -1
        End Try

        ret_value = SQL_DataReader.Read()
        Try
            result = SQL_DataReader(0)
        Catch ex2 As Exception
            Return (-1)
        Finally
            SQL_DataReader.Close()
        End Try

        Return (result)

    End Function

#End Region

#Region "    Alter Column Width"
    ''' <summary>
    ''' Changes a column's type; Ensure_ColumnWidth uses it to widen text columns.
    ''' </summary>
    Public Shared Function Alter_Column(ByVal tablename As String, ByVal columnname As String, ByVal datatype As String) As Boolean
        Dim updatesucceeded As Boolean
        SQL_Command.CommandText = "ALTER TABLE " & tablename & " ALTER COLUMN " & columnname & " " & datatype
        SQL_Command.Connection = SQL_Connection
        Try
            updatesucceeded = SQL_Command.ExecuteNonQuery
        Catch ex As Exception
            updatesucceeded = False
        End Try
        Return updatesucceeded
    End Function

#End Region

#Region "    Ensure Column Length"

    ''' <summary>
    ''' Only ever widens. A column of length 50 asked for 100 becomes nvarchar(100), while a column
    ''' already at 200 is left alone and True is returned. If the current length cannot be read
    ''' (-1), nothing is altered and False is returned.
    ''' </summary>
    Public Shared Function Ensure_ColumnWidth(ByVal tablename As String, ByVal columnname As String, ByVal width As Integer) As Boolean

        Dim CurrentColumnWidth As Long
        Dim result As Boolean = True
        ' result is True at this point, so the lookup always runs.
        If result Then
            CurrentColumnWidth = Get_Column_Max_Length(tablename, columnname)
            If CurrentColumnWidth < 0 Then
                result = False
            End If
        End If

        If result And CurrentColumnWidth < width Then
            result = Alter_Column(tablename, columnname, "nvarchar(" & width.ToString & ")")
        End If

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s. Empty or Nothing input returns "".
    ''' </summary>
    Public Shared Function FormatString(ByVal indata As String) As String

        Dim outdata As String = ""
        If indata <> "" Then
            For count As Integer = 0 To indata.Length - 1
                If indata.Substring(count, 1) = "'" Then
                    outdata &= "''"
                Else
                    outdata &= indata.Substring(count, 1)
                End If
            Next
        End If
        Return outdata

    End Function

#Region "Format a datatime into sql usable format"

    ''' <summary>
    ''' Produces year-month-day hour:minute:second with zero padding and a 24-hour clock; hour 9,
    ''' minute 5, second 0 yields 09:05:00. Fractions of a second are dropped.
    ''' </summary>
    Public Shared Function FormatDateAsString(ByVal indate As Date) As String

        Dim result As String = ""
        result = indate.Year.ToString("0000")
        result &= "-"
        result &= indate.Month.ToString("00")
        result &= "-"
        result &= indate.Day.ToString("00")
        result &= " "
        result &= indate.Hour.ToString("00")
        result &= ":"
        result &= indate.Minute.ToString("00")
        result &= ":"
        result &= indate.Second.ToString("00")

        Return result

    End Function

#End Region

#Region "    Repair Database Function"

    ''' <summary>
    ''' Repairs the open database file in place. It backs the file up, closes the connection, runs
    ''' the engine's repair with DeleteCorruptedRows, then dumps both the repaired file and the
    ''' backup through ReturnFullData and compares the text. Identical dumps mean nothing was lost,
    ''' so the backup is deleted; otherwise the backup stays beside the file. It ends by reopening
    ''' the repaired file.
    ''' </summary>
    Public Shared Sub Repair()

        Dim CN As String = SQL_Connection.ConnectionString
        ' Must run while the connection still holds the string built by DB_Open, because the path
        ' is parsed from it.
        Dim ConnectionParts() As String = CN.Split(";"c)
        Dim pw As String = "<DATABASE_PASSWORD>"
        ' Closes the connection before copying and repairing so the file is not held open.
        SQL.DB_Open(0)
        Dim DataSourceParts() As String = ConnectionParts(0).Split("="c)
        ' ConnectionParts(0) is "data source = path"; splitting on '=' and trimming leading spaces
        ' leaves the path, so " C:\data\app.sdf" becomes C:\data\app.sdf.
        Dim Location As String = DataSourceParts(1).TrimStart(" "c)
        ' C:\data\app.sdf gives C:\data\app_original.sdf; an earlier backup with that name is
        ' overwritten.
        Dim Backupfile As String = Location.Substring(0, Location.LastIndexOf(".")) & "_original.sdf"
        File.Copy(Location, Backupfile, True)

        Dim orig_data_before_repair As String = ""
        Dim new_data_after_repair As String = ""
        Dim engine As New SqlCeEngine("data source = " & Location & ";Password=" & pw & ";")
        SQL.DB_Open(False)
        engine.Repair(Nothing, RepairOption.DeleteCorruptedRows)
        engine.Dispose()
        ' Each ReturnFullData call opens and closes its own file through the shared connection, so
        ' the two dumps run one after the other.
        Dim result As Boolean = SQL.ReturnFullData(Location, pw, False, new_data_after_repair)
        result = SQL.ReturnFullData(Backupfile, pw, False, orig_data_before_repair)
        Dim justfilename As String = Location.Substring(Location.LastIndexOf("\") + 1)

        If new_data_after_repair = orig_data_before_repair Then
            File.Delete(Backupfile)
            globals.syslog.add(classsyslog.types.Warning, "Automated database maintenance carried out on '" & justfilename & "', full data verification passed.")
        Else
            globals.syslog.add(classsyslog.types.Warning, "Automated database maintenance carried out on '" & justfilename & "'.")
        End If

        ' Leaves the repaired database open on the shared connection for later calls.
        SQL.DB_Open(True, Location, pw)

    End Sub

#End Region

#Region "    ReturnFullData"

    ''' <summary>
    ''' Serialises every table of a database into one text block. Each table gets a TABLE_NAME line,
    ''' its column definitions, and then each row as quoted comma-separated values. Opening the file
    ''' replaces the shared connection, and the connection is closed at the end, so a database the
    ''' caller had open is no longer open afterwards. Returns False and leaves output untouched when
    ''' the file cannot be opened.
    ''' </summary>
    Public Shared Function ReturnFullData(ByVal DatabaseFile As String, ByVal Password As String, ByVal IncludeFilename As Boolean, ByRef output As String) As Boolean
        ' Returns a single string containing all data in the database
        Dim Success As Boolean

        If DB_Open(True, DatabaseFile, Password) Then
            ' Holds up to 2001 table names in column 0.
            Dim tablelist(1, 2000) As String
            Dim ColCount As Integer
            Dim RowCount As Integer
            ' Get_Table's rows output lands here as the number of distinct table names, and its
            ' cols output lands in lastrow_tablelist.
            Dim TableCount As Integer = 0
            Dim lastrow_tablelist As Integer = 0

            ColCount = 0
            RowCount = 0
            If IncludeFilename = True Then
                output = DatabaseFile & vbCrLf
            Else
                output = ""
            End If
            'Get the table count
            Call Get_Table("INFORMATION_SCHEMA.COLUMNS", tablelist, lastrow_tablelist, TableCount, "", "DISTINCT TABLE_NAME", "")

            'Table structure and contents
            For tabcount = 0 To TableCount - 1
                Dim ColumnTotal As Long = Count("INFORMATION_SCHEMA.COLUMNS", "*", "TABLE_NAME='" & tablelist(0, tabcount) & "'")
                Dim RowTotal As Long = Count(tablelist(0, tabcount), "*")
                ' Sized to at least 201 columns by 2001 rows, or larger when the table's own
                ' column or row totals exceed that. This lets the same array hold both the schema
                ' query and the table data below.
                Dim table_contents(Math.Max(200, ColumnTotal), Math.Max(2000, RowTotal)) As String
                ' Each schema row describes one column of the table (position, name, type, maximum
                ' length), so RowCount here is the table's column count and ColCount is 4.
                Call Get_Table("INFORMATION_SCHEMA.COLUMNS", table_contents, ColCount, RowCount, "", "ORDINAL_POSITION,COLUMN_NAME,DATA_TYPE,CHARACTER_MAXIMUM_LENGTH", "TABLE_NAME='" & tablelist(0, tabcount) & "'")
                output &= "TABLE_NAME: " & tablelist(0, tabcount) & vbCrLf
                output &= "  TABLE STRUCTURE" & vbCrLf
                For columns = 0 To RowCount - 1
                    output &= "    "
                    For rows = 0 To ColCount - 1
                        ' The first index is the field and the second is the schema row, matching
                        ' Get_Table's array(column, row) layout despite the loop variable names.
                        output &= table_contents(rows, columns) & ","
                    Next
                    ' TrimEnd removes every trailing comma, so "1,id,int," becomes "1,id,int" when
                    ' the length field is empty.
                    output = output.TrimEnd(","c)
                    output &= vbCrLf
                Next

                Call Get_Table(tablelist(0, tabcount), table_contents, ColCount, RowCount)
                output &= "  TABLECONTENTS" & vbCrLf
                For rows = 0 To RowCount - 1
                    output &= "    "
                    For cols = 0 To ColCount - 1
                        ' Each value is wrapped in double quotes, so a row (1, abc) becomes
                        ' "1","abc" and the trailing commas removed next are only separators.
                        output &= """" & table_contents(cols, rows) & ""","
                    Next
                    output = output.TrimEnd(","c)
                    output &= vbCrLf
                Next
            Next
            Success = True
            ' Closes the connection; 0 converts to False.
            Call DB_Open(0)

        End If
        Return Success

    End Function

#End Region

End Class
