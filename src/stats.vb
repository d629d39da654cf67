Imports System.Data.SqlServerCe

''' <summary>
''' Key-press counts for each form and a histogram of readings are both stored in one
''' password-protected SQL Server Compact file at a fixed path, and whichever class runs first
''' creates the file and its two tables.
''' </summary>
Friend Module stats

    Private Const STATSDBFILENAME As String = "STATS.SDF"
    Private Const STATSDBPASSWORD As String = "STATS_DB_PASSWORD"
    Private Const ENABLED As Boolean = True

    Public cp As classStatsForm
    ''' <summary>
    ''' Built together with the module, so its constructor may create the database file the first
    ''' time the module is used.
    ''' </summary>
    Public statsreadings As New classStatsReading

#Region " database creation "
    ''' <summary>
    ''' Acts only when the file is missing. The engine uses the filename passed in, but both table
    ''' helpers open the fixed path, so the tables land in the new file only when filename is that
    ''' path, as it is for both callers shown.
    ''' </summary>
    Private Sub createstatstables(ByVal filename As String)
        Dim sqlConnectionString As String = "data source = " + filename + ";Password=" + STATSDBPASSWORD + ";"

        If Not System.IO.File.Exists(filename) Then
            Dim engine As SqlCeEngine = New SqlCeEngine(sqlConnectionString)
            engine.CreateDatabase()

            ' creating the tables
            createkeyactivitytable()
            createreadingtable()
        End If
    End Sub

    ''' <summary>
    ''' Opens its own connection to the fixed path and creates keyactivity, one row per form holding
    ''' the form name and its counts as a comma-separated string. An error from CREATE, such as an
    ''' existing table, is swallowed, so a repeat call does no harm.
    ''' </summary>
    Private Sub createkeyactivitytable()
        Dim dbfilename As String
        Dim sql_connection_string As String
        Dim sql_connection As New SqlCeConnection
        Dim sql_command As New SqlCeCommand

        dbfilename = "\SDMemory\ADP400\Databases\" + STATSDBFILENAME
        sql_connection_string = "data source = " + dbfilename + ";Password=" + STATSDBPASSWORD + ";"
        sql_connection = New SqlCeConnection(sql_connection_string)
        sql_connection.Open()
        sql_command.Connection = sql_connection

        ' add the table if it doesn't exist
        sql_command.CommandText = "CREATE TABLE keyactivity (object nvarchar(50), data nvarchar(100));"

        Try : sql_command.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        sql_connection.Close()

    End Sub


    ''' <summary>
    ''' Creates readings and seeds 183 rows, one per bucket from -91 to 91, each starting at 0; -91
    ''' and 91 are named rangelow and rangehigh, the rest "range" plus a signed two-digit number,
    ''' e.g. -5 gives "range-05", 0 gives "range+00" and 37 gives "range+37". Each insert's error is
    ''' ignored separately.
    ''' </summary>
    Private Sub createreadingtable()
        Dim dbfilename As String
        Dim sql_connection_string As String
        Dim sql_connection As New SqlCeConnection
        Dim sql_command As New SqlCeCommand
        Dim parameter As String

        dbfilename = "\SDMemory\ADP400\Databases\" + STATSDBFILENAME
        sql_connection_string = "data source = " + dbfilename + ";Password=" + STATSDBPASSWORD + ";"
        sql_connection = New SqlCeConnection(sql_connection_string)
        sql_connection.Open()
        sql_command.Connection = sql_connection

        ' add the table if it doesn't exist
        sql_command.CommandText = "CREATE TABLE readings (parameter nvarchar(50), value bigint);"
        Try : sql_command.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        ' adding the default entries
        For p As Integer = -91 To 91
            If (p = -91) Then
                parameter = "rangelow"
            ElseIf (p = 91) Then
                parameter = "rangehigh"
            Else
                parameter = "range" + p.ToString("+00;-00")
            End If
            sql_command.CommandText = "INSERT INTO readings (parameter,value) VALUES ('" + parameter + "',0)"
            Try : sql_command.ExecuteNonQuery()
            Catch ex As Exception
            End Try

        Next
        sql_connection.Close()

    End Sub
#End Region

#Region " class statsForm "
    ''' <summary>
    ''' Chooses the second index of _keycount, so held and ordinary presses are tallied apart.
    ''' </summary>
    Public Enum statskeyheld
        notheld
        held
    End Enum

    ''' <summary>
    ''' The order fixes both the first index of _keycount and each counter's place in the stored
    ''' string; num0..num9 have values 4..13, which the digit mapping in recordkey and
    ''' recordkeypress depends on.
    ''' </summary>
    Public Enum statskeys
        softA
        softB
        softC
        softD
        num0
        num1
        num2
        num3
        num4
        num5
        num6
        num7
        num8
        num9
        arrowleft
        arrowright
    End Enum

    ''' <summary>
    ''' Counts presses per key for one form: the constructor loads or creates the form's row, the
    ''' record methods add to counts in memory, and save writes them back. Every public member acts
    ''' only when the value-2 bit of statsmode is set.
    ''' </summary>
    Public Class classStatsForm

        ''' <summary>
        ''' Bounds (16, 2) give 17 by 3 elements; only indices 0–15 and 0–1 are used.
        ''' </summary>
        Private _keycount(16, 2) As Long
        Private _formname As String
        Private sqlConnection As New SqlCeConnection
        Private sqlConnectionString As String
        Private sqlCommand As New SqlCeCommand

        ''' <summary>
        ''' When the flag is clear nothing is set up, not even _formname or a connection string.
        ''' Otherwise a stored row for the form is parsed into _keycount, or, if none exists, a row
        ''' is inserted holding the current counts, all zero here. The connection is closed again
        ''' before returning, and save reopens it.
        ''' </summary>
        Public Sub New(ByVal formname As String)
            If ((globals.config.service.statsmode And 2) <> 0) Then
                _formname = formname

                Dim dbfilename As String = "\SDMemory\ADP400\Databases\" + STATSDBFILENAME
                sqlConnectionString = "data source = " + dbfilename + ";Password=" + STATSDBPASSWORD + ";"

                Dim reader As System.Data.Common.DbDataReader
                Dim datastring As String

                ' check if database exist and create it if it doesn't
                If Not System.IO.File.Exists(dbfilename) Then
                    createstatstables(dbfilename)
                End If

                sqlConnection = New SqlCeConnection(sqlConnectionString)
                sqlCommand.Connection = sqlConnection
                Try : sqlConnection.Open()
                Catch ex As Exception
                End Try

                If (sqlConnection.State = ConnectionState.Open) Then

                    ' Add the form name if it doesn't exist,
                    ' otherwise read its stored counts
                    Try
                        sqlCommand.CommandText = "SELECT * FROM keyactivity WHERE object=@object"
                        sqlCommand.Parameters.Clear()
                        ' A Nothing form name is looked up and stored as an empty string, and save
                        ' does the same, so both reach the same row.
                        sqlCommand.Parameters.AddWithValue("@object", If(formname, ""))
                        reader = sqlCommand.ExecuteReader()
                        If (reader.Read) Then
                            datastring = CType(reader("data"), String)
                            readdatastring(datastring)
                        Else
                            ' The @object parameter added for the SELECT is still on the command,
                            ' so the INSERT reuses it.
                            sqlCommand.CommandText = "INSERT INTO keyactivity (object,data) VALUES (@object,'" + createdatastring() + "')"
                            sqlCommand.ExecuteNonQuery()
                        End If
                    Catch ex As Exception
                    End Try
                End If

                sqlConnection.Close()

            End If
        End Sub


        ''' <summary>
        ''' Several keys share one counter: Escape and F1 count as softA, Up and F2 as softB, Down
        ''' and F3 as softC, Enter and F4 as softD. Top-row digits (codes 48–57) and keypad digits
        ''' (96–105) both land on num0..num9, and all other keys are ignored.
        ''' </summary>
        Public Sub recordkey(ByVal keycode As System.Windows.Forms.Keys, Optional ByVal held As statskeyheld = statskeyheld.notheld)
            'record number keys as well as arrows

            If ((globals.config.service.statsmode And 2) <> 0) Then
                Dim keys As Windows.Forms.Keys
                Dim numpadkey As Windows.Forms.Keys
                Select Case keycode
                    Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                        recordspecifickey(statskeys.softA, held)
                    Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                        recordspecifickey(statskeys.softB, held)
                    Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                        recordspecifickey(statskeys.softC, held)
                    Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                        recordspecifickey(statskeys.softD, held)
                    Case Windows.Forms.Keys.Left
                        recordspecifickey(statskeys.arrowleft, held)
                    Case Windows.Forms.Keys.Right
                        recordspecifickey(statskeys.arrowright, held)
                    Case 48 To 57
                        ' The code for '0' is 48, and 48 - 44 = 4 = num0, so '7' (55) becomes 11 =
                        ' num7.
                        keys = CType(CInt(keycode) - 44, Windows.Forms.Keys)
                        recordspecifickey(keys, held)
                    Case 96 To 105
                        ' The code for keypad 0 is 96, and 96 - 92 = 4, so keypad digits share the
                        ' top-row digit counters.
                        numpadkey = CType(CInt(keycode) - 92, Windows.Forms.Keys)
                        recordspecifickey(numpadkey, held)
                End Select
            End If
        End Sub

        Public Sub recordkeypress(ByVal key As Windows.Forms.KeyPressEventArgs, Optional ByVal held As statskeyheld = statskeyheld.notheld)
            If ((globals.config.service.statsmode And 2) <> 0) Then
                Dim keys As statskeys
                Dim ky As Char = key.KeyChar
                Select Case ky
                    Case "0"c To "9"c
                        ' The character '0' has code 48, and 48 - 44 = 4 selects num0, matching
                        ' recordkey's mapping.
                        keys = CType((Asc(key.KeyChar) - 44), statskeys)
                        recordspecifickey(keys, held)
                End Select
            End If
        End Sub

        Private Sub recordspecifickey(ByVal key As statskeys, ByVal held As statskeyheld)
            ' increment the count corresponding to the key
            _keycount(key, held) = _keycount(key, held) + 1
        End Sub

        ''' <summary>
        ''' Writes all 32 counters as comma-separated numbers, the 16 not-held counts first and then
        ''' the 16 held counts in enum order, e.g. "3,0,…,1"; the final comma is cut off.
        ''' readdatastring must walk the same order.
        ''' </summary>
        Private Function createdatastring() As String
            Dim str As String = ""
            Dim held As statskeyheld
            Dim key As statskeys
            Dim datastring As String


            For held = statskeyheld.notheld To statskeyheld.held
                For key = statskeys.softA To statskeys.arrowright
                    str = str + _keycount(key, held).ToString + ","
                Next
            Next
            str = str.Substring(0, str.Length - 1)
            datastring = str
            Return datastring
        End Function

        ''' <summary>
        ''' Each field is converted from text to Long as it is assigned. Fewer than 32 fields makes
        ''' fields(i) throw, and the constructor's Try absorbs that, leaving the counts read up to
        ''' that point.
        ''' </summary>
        Private Sub readdatastring(ByVal datastring As String)
            ' reading comma delimited data
            Dim reader As String = datastring
            Dim fields() As String = reader.Split(New Char() {","c})
            Dim i As Integer = 0
            Dim held As statskeyheld
            Dim key As statskeys

            For held = statskeyheld.notheld To statskeyheld.held
                For key = statskeys.softA To statskeys.arrowright
                    _keycount(key, held) = fields(i)
                    i = i + 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Uses UPDATE only, so the row must already exist, as the constructor's insert ensures.
        ''' Failures to open or update are ignored.
        ''' </summary>
        Public Sub save()
            If ((globals.config.service.statsmode And 2) <> 0) Then
                ' A screen made while statistics were off has no database set up, so nothing is saved.
                If sqlConnection.State = ConnectionState.Closed Then
                    Try : sqlConnection.Open()
                    Catch ex As Exception
                    End Try
                End If

                sqlCommand.Connection = sqlConnection
                ' The data string holds only digits and commas, so it is placed straight into the
                ' SQL, while the form name goes through @object.
                sqlCommand.CommandText = "UPDATE keyactivity SET data='" + createdatastring() + "' WHERE object=@object"
                sqlCommand.Parameters.Clear()
                sqlCommand.Parameters.AddWithValue("@object", If(_formname, ""))
                Try : sqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                End Try

                Try : sqlConnection.Close()
                Catch ex As Exception
                End Try
            End If
        End Sub
    End Class
#End Region ' class statsForm

#Region " class stats for battery readings "
    ''' <summary>
    ''' Keeps a histogram: each reading adds one to the count of the one-unit bucket it falls in.
    ''' </summary>
    Public Class classStatsReading
        Private sqlConnection As New SqlCeConnection
        Private sqlConnectionString As String
        Private sqlCommand As New SqlCeCommand

        ''' <summary>
        ''' Makes sure the database exists and sets the connection string without opening it;
        ''' recordreading opens and closes the connection for each reading.
        ''' </summary>
        Public Sub New()
            Dim dbfilename As String = "\SDMemory\ADP400\Databases\" + STATSDBFILENAME
            sqlConnectionString = "data source = " + dbfilename + ";Password=" + STATSDBPASSWORD + ";"
            If Not System.IO.File.Exists(dbfilename) Then
                createstatstables(dbfilename)
            End If
            sqlConnection.ConnectionString = sqlConnectionString
        End Sub

        Public Sub recordreading(ByVal value As Double)
            Dim rangevalue As Integer
            Dim parameter As String

            ' Clamping sends e.g. -90.5 to -91 (rangelow) and 90.5 to 91 (rangehigh), while
            ' exactly -90 or 90 keep their own buckets.
            Select Case value
                Case Is < -90
                    value = -91
                Case Is > 90
                    value = +91
            End Select

            ' Floor, not rounding, so bucket n covers [n, n+1): 12.7 goes to "range+12" and -0.5
            ' to "range-01".
            rangevalue = CInt(System.Math.Floor(value))
            If rangevalue = -91 Then
                parameter = "rangelow"
            ElseIf rangevalue = 91 Then
                parameter = "rangehigh"
            Else
                parameter = "range" + rangevalue.ToString("+00;-00")
            End If

            If sqlConnection.State = ConnectionState.Closed Then
                sqlConnection.Open()
            End If
            sqlCommand.Connection = sqlConnection

            ' check if reading already exists
            sqlCommand.CommandText = "SELECT * FROM readings WHERE parameter='" + parameter + "'"
            Dim newvalue As Integer
            Dim reader As System.Data.Common.DbDataReader
            Try : sqlCommand.ExecuteReader()
            Catch ex As Exception
                sqlConnection.Close()
                Return
            End Try

            Try : reader = sqlCommand.ExecuteReader()
            Catch ex As Exception
                sqlConnection.Close()
                Return
            End Try
            ' A found row is stored back as its value plus one. With no row, newvalue is 0 and the
            ' UPDATE matches nothing, so no row is ever created here; the buckets rely on the rows
            ' seeded by createreadingtable.
            If (reader.Read) Then
                newvalue = CType(reader("value"), Integer) + 1
            Else
                newvalue = 0
            End If

            ' update value
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandText = "UPDATE readings SET value='" + newvalue.ToString + "' WHERE parameter='" + parameter + "'"
            Try : sqlCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            ' Closed after each reading, so the file is not held open between calls.
            sqlConnection.Close()

        End Sub

    End Class
#End Region
End Module
