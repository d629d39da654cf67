''' <summary>
''' Keeps a capped event log in the local "syslog" table, whose rows hold an integer key i, a type
''' byte, a timestamp, a user name, text, an exported flag and a comment. Callers write through the
''' public add overloads: while one write is running, further entries are queued and stored by the
''' same outer call, in call order. Each write drops the lowest key when the table is full and
''' inserts at the highest key plus one. Counting, loading, clearing and CSV export filter rows
''' through the clause built by wheretext and mostly share the global SQL connection, while load
''' fills the public fields that the writing path also uses as staging. capacitywarnings compares
''' the row count against two thresholds to prompt the user.
''' </summary>
Public Class classsyslog
    ''' <summary>
    ''' When a write finds exactly this many rows, the lowest key is deleted before the insert, so
    ''' each write past the cap keeps the table at this size.
    ''' </summary>
    Public Const MAXEVENTS As Long = 11000
    ''' <summary>
    ''' Thresholds for capacitywarnings: at LIMITEVENTS or more rows the "full" dialog is shown, and
    ''' from WARNEVENTS up to LIMITEVENTS the "approaching full" dialog is shown.
    ''' </summary>
    Public Const LIMITEVENTS As Long = 10000
    Public Const WARNEVENTS As Long = 9000

    Public Enum types As Byte
        ''' <summary>
        ''' No filter bit maps to type 0, because wheretext turns bit n into type=n+1, so a
        ''' type-filtered query never returns blank entries, and typetext gives an empty label for
        ''' them.
        ''' </summary>
        LOGENTRY_BLANK = 0
        LOGENTRY_CALIB = 1
        LOGENTRY_CONFIG = 2
        LOGENTRY_ERROR = 3
        LOGENTRY_POWER = 4
        LOGENTRY_INFO = 5
        LOGENTRY_SECURITY = 6
        LOGENTRY_FILESAVED = 7
        ' Further names used by callers, each on the type index of its meaning (the filter is a
        ' bit mask over these 8 indexes).
        calibration = LOGENTRY_CALIB
        ''' <summary>
        ''' Aliases are equal in value to their base member, so a stored row keeps only the base
        ''' number. A test such as type = types.LOGENTRY_ERROR in perform_add is also true for err
        ''' and configerror.
        ''' </summary>
        zero = LOGENTRY_CALIB
        spancomplete = LOGENTRY_CALIB
        action = LOGENTRY_CONFIG
        application = LOGENTRY_CONFIG
        CONF = LOGENTRY_CONFIG
        config = LOGENTRY_CONFIG
        configchange = LOGENTRY_CONFIG
        events = LOGENTRY_CONFIG
        log = LOGENTRY_CONFIG
        parameters = LOGENTRY_CONFIG
        settingchange = LOGENTRY_CONFIG
        settings = LOGENTRY_CONFIG
        success = LOGENTRY_CONFIG
        system = LOGENTRY_CONFIG
        configerror = LOGENTRY_ERROR
        err = LOGENTRY_ERROR
        general = LOGENTRY_INFO
        custom = LOGENTRY_INFO
        exportedlogcleared = LOGENTRY_INFO
        info = LOGENTRY_INFO
        information = LOGENTRY_INFO
        message = LOGENTRY_INFO
        resultsave = LOGENTRY_INFO
        sysevent = LOGENTRY_INFO
        warning = LOGENTRY_INFO
        manualchange = LOGENTRY_SECURITY
        newuser = LOGENTRY_SECURITY
        protectionlevel = LOGENTRY_SECURITY
        security = LOGENTRY_SECURITY
        settingschange = LOGENTRY_SECURITY
        user = LOGENTRY_SECURITY
        userchange = LOGENTRY_SECURITY
        usersetup = LOGENTRY_SECURITY
        usersoption = LOGENTRY_SECURITY
        usertype = LOGENTRY_SECURITY
        datarecordcreate = LOGENTRY_FILESAVED
        datatransfer = LOGENTRY_FILESAVED
        export = LOGENTRY_FILESAVED
        exporteddata = LOGENTRY_FILESAVED
        moduluppdatering = LOGENTRY_FILESAVED
        pdf = LOGENTRY_FILESAVED
        pdf_report_created = LOGENTRY_FILESAVED
        reportcreated = LOGENTRY_FILESAVED
        systemevent = LOGENTRY_FILESAVED
    End Enum

    ''' <summary>
    ''' Snapshot of one entry taken when add is called, so a queued entry keeps its own time, user
    ''' and text rather than reading the outer class's shared fields, which change as other entries
    ''' are written.
    ''' </summary>
    Public Class classsyslogitem
        Public type As classsyslog.types
        Public datetime As DateTime
        Public username As String
        Public text As String
        Public comment As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The time is captured now, not when the entry is written. If the logged-in index lies
        ''' inside the member list, the entry goes to member 0 when member 2's pin equals the
        ''' disabling pin, and otherwise to the logged-in member. In that second case, with
        ''' cfrenabled at 0, the name "administrator" is stored as "supervisor". If the index lies
        ''' outside the list, member 0 is used, or "unknown" when the list is empty.
        ''' </summary>
        Public Sub New(ByVal _type As types, ByVal _text As String)
            type = _type
            text = _text
            datetime = Now
            If (globals.users.loggedin < globals.users.member.Count) Then
                If (globals.users.member.Item(2).pin = globals.users.disablingpin) Then
                    username = globals.users.member.Item(0).name
                Else
                    username = globals.users.member.Item(globals.users.loggedin).name

                    If globals.instrument.cfrenabled = 0 Then
                        If username = "administrator" Then
                            username = "supervisor"
                        End If
                    End If
                End If
            Else
                If globals.users.member.Count > 0 Then
                    username = globals.users.member.Item(0).name
                Else
                    username = "unknown"
                End If
            End If
        End Sub

        ''' <summary>
        ''' Takes the user name exactly as given, without the lookup or renaming done by the
        ''' two-argument constructor.
        ''' </summary>
        Public Sub New(ByVal _type As types, ByVal _username As String, ByVal _text As String)
            type = _type
            text = _text
            username = _username
            datetime = Now
        End Sub
    End Class

    ''' <summary>
    ''' These fields serve two roles: add(type, text) stages its entry in them before writing, and
    ''' load fills them with a stored row, so one call can overwrite the other's values.
    ''' </summary>
    Public type As types
    Public datestr As String
    Public timestr As String
    Public datetime As DateTime
    Public username As String
    Public text As String
    Public exported As Byte
    Public comment As String

    ''' <summary>
    ''' Guard against re-entry: if add runs again while a write is in progress, the new entry goes
    ''' to the queue, and the outer call stores it before clearing busy.
    ''' </summary>
    Private busy As Boolean
    Private queue As New List(Of classsyslogitem)

    ''' <summary>
    ''' Private connection and command used only by perform_add through sqlcommon, separate from the
    ''' global SQL object that the other methods use.
    ''' </summary>
    Private SQL_Connection As New SqlServerCe.SqlCeConnection
    Private SQL_Command As New SqlServerCe.SqlCeCommand

    ''' <summary>
    ''' Always returns True. The entry is queued when a write is already running; otherwise it is
    ''' written along with anything queued meanwhile.
    ''' </summary>
    Public Function add(ByVal _type As types, ByVal _user As String, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _user, _text)

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True

            add(syslogitem)

            busy = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The item built here is used only if it has to be queued. A direct write instead stages the
    ''' shared fields and takes the plain logged-in member name, falling back to "unknown" on any
    ''' exception, without the constructor's member 2 check or administrator renaming.
    ''' </summary>
    Public Function add(ByVal _type As types, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _text)

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True

            type = _type
            text = _text
            datetime = Now
            Try
                username = globals.users.member.Item(globals.users.loggedin).name
            Catch ex As Exception
                username = "unknown"
            End Try

            ' The date passed here feeds only datestr and timestr in perform_add; the stored
            ' timestamp comes from the datetime field set just above.
            add(datetime)

            busy = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Drains the queue by copying each item into the shared fields before writing it. Removal
    ''' comes after the write, so an entry added by a re-entrant call during the write lands behind
    ''' the current one.
    ''' </summary>
    Private Function add(ByVal currentdate As DateTime) As Boolean
        perform_add(currentdate)

        While queue.Count > 0
            text = queue(0).text
            type = queue(0).type
            username = queue(0).username
            currentdate = queue(0).datetime

            perform_add(currentdate)

            queue.RemoveAt(0)
        End While
    End Function

    ''' <summary>
    ''' Same drain as the date-based overload, but queued items are written directly without
    ''' touching the shared fields.
    ''' </summary>
    Private Function add(ByVal syslogitem As classsyslogitem) As Boolean
        perform_add(syslogitem)

        While queue.Count > 0
            perform_add(queue(0))

            queue.RemoveAt(0)
        End While
    End Function

    ''' <summary>
    ''' Key allocation: with an empty table the count is 0 and the new key is 0; otherwise it is
    ''' max(i)+1, so keys 0..4 give key 5. Keys only grow and deleted keys are never reused, which
    ''' leaves gaps that load and the export and clear walks must step over.
    ''' </summary>
    Private Function perform_add(ByVal syslogitem As classsyslogitem) As Boolean
        Dim index As Long
        Dim temp As String

        temp = ""

        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")

        index = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", _
                                "syslog", "i", "")

        ' At the cap the lowest key is deleted and index is set to 1 only so that the next branch
        ' runs. With keys 300..11299 present, key 300 is removed and the new row gets key 11300.
        If index = classsyslog.MAXEVENTS Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "min(i)", "syslog", "i >= 0", temp)
            index = Convert.ToInt32(temp)

            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "syslog", "i=" & index.ToString)
            index = 1
        End If

        If index > 0 Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "max(i)", "syslog", "i >= 0", temp)
            index = Convert.ToInt32(temp) + 1
        End If

        ' The type is stored as its byte value and the timestamp as DateTime.ToString in the
        ' current culture. Every new row starts with exported 0 and an empty comment.
        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "syslog", _
                               "i,type,datetime,username,text,exported,comment", _
                               index.ToString & "," _
                               & Convert.ToByte(syslogitem.type).ToString & ",'" _
                               & syslogitem.datetime.ToString & "','" _
                               & SQL.FormatString(syslogitem.username) & "','" _
                               & SQL.FormatString(syslogitem.text) & "',0,''")

        ' The connection is closed before lastloggederror is updated, so that update does not
        ' depend on the database.
        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\ADP400\Databases\syslog.sdf", "")

        ' Only error-type entries are copied to globals.lastloggederror; this overload leaves its
        ' datestr and timestr unchanged.
        If syslogitem.type = types.LOGENTRY_ERROR Then
            globals.lastloggederror.type = syslogitem.type
            globals.lastloggederror.datetime = syslogitem.datetime
            globals.lastloggederror.username = syslogitem.username
            globals.lastloggederror.text = syslogitem.text
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same key allocation and trimming as the item overload, but reads the entry from the shared
    ''' fields, which add or the queue drain must set first.
    ''' </summary>
    Private Function perform_add(ByVal currentdate As DateTime) As Boolean
        Dim index As Long
        Dim temp As String

        temp = ""

        ' Fixed day/month/two-digit-year and 24-hour formats, independent of the configured date
        ' format used by the CSV export.
        datestr = currentdate.ToString("dd/MM/yy")
        timestr = currentdate.ToString("HH:mm:ss")

        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")

        index = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", _
                                "syslog", "i", "")

        If index = classsyslog.MAXEVENTS Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "min(i)", "syslog", "i >= 0", temp)
            index = Convert.ToInt32(temp)

            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "syslog", "i=" & index.ToString)
            index = 1
        End If

        If index > 0 Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "max(i)", "syslog", "i >= 0", temp)
            index = Convert.ToInt32(temp) + 1
        End If

        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>", "syslog", _
                               "i,type,datetime,username,text,exported,comment", _
                               index.ToString & "," _
                               & Convert.ToByte(Me.type).ToString & ",'" _
                               & Me.datetime.ToString & "','" _
                               & SQL.FormatString(Me.username) & "','" _
                               & SQL.FormatString(Me.text) & "',0,''")

        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\ADP400\Databases\syslog.sdf", "")

        ' Unlike the item overload, this one also passes datestr and timestr on to
        ' lastloggederror.
        If Me.type = types.LOGENTRY_ERROR Then
            globals.lastloggederror.type = Me.type
            globals.lastloggederror.datestr = Me.datestr
            globals.lastloggederror.timestr = Me.timestr
            globals.lastloggederror.datetime = Me.datetime
            globals.lastloggederror.username = Me.username
            globals.lastloggederror.text = Me.text
        End If

        Return True
    End Function

    ''' <summary>
    ''' After this the row count is 0, so the next write starts again at key 0.
    ''' </summary>
    Public Function clear() As Boolean
        'Remove all data from the database
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        SQL.Delete_All("syslog")
        SQL.DB_Open(False, "", "")

        Return True
    End Function

    ''' <summary>
    ''' The connection is left open by default, so loops that are already walking keys on the global
    ''' connection can delete row after row.
    ''' </summary>
    Public Function clearindividual(ByVal i As Integer, Optional ByVal keepopen As Boolean = True) As Boolean
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        clearindividual = SQL.Delete("syslog", "i=" & i.ToString)
        If Not keepopen Then
            SQL.DB_Open(False, "", "")
        End If
    End Function

    ''' <summary>
    ''' Deletes each row matching the filter one at a time, in the requested order, and draws
    ''' progress as it goes. The number of rows to delete is counted once up front, and that count
    ''' bounds the loop. remaining starts below any key (oldest first) or above any key (newest
    ''' first).
    ''' </summary>
    Public Function clearfiltered(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
        Dim result As Boolean
        Dim noevents As Long
        Dim indexactual As String
        Dim remaining As Long
        Dim where As String
        Dim intCount As Long

        result = False
        indexactual = ""
        where = ""
        intCount = 0
        remaining = 0

        ' This count closes the global connection, because leaveopen defaults to False, which is
        ' why the database is opened again below.
        noevents = globals.syslog.count(filteroptions,)

        If noevents > 0 Then
            result = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")

            If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                remaining = -1
            Else
                remaining = Long.MaxValue
            End If

            picprogress.Visible = True

            While ((intCount < noevents) And (result = True))

                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(418), (intCount + 1).ToString & globals.lang.names(88) & noevents.ToString)

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    ' Each step picks the smallest matching key at or above remaining, or the
                    ' largest at or below it, then moves one past it. With oldest first and
                    ' matches at keys 4, 7 and 9, remaining goes -1 → 4, 5 → 7, 8 → 9.
                    where = globals.syslog.wheretext(filteroptions) & " and i >= " & remaining.ToString
                    SQL.Get_Text_Generic("min(i)", "syslog", where, indexactual)
                Else
                    where = "(" & globals.syslog.wheretext(filteroptions) & ") and i <= " & remaining.ToString
                    SQL.Get_Text_Generic("max(i)", "syslog", where, indexactual)
                End If

                remaining = Convert.ToInt32(indexactual)

                clearindividual(CInt(remaining))
                intCount += 1

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    remaining += 1
                Else
                    remaining -= 1
                End If
            End While

            SQL.DB_Open(False, "", "")

            ' result here is the return value of DB_Open. The info entry is written only after the
            ' global connection is closed, since add uses its own connection.
            If result = True Then
                globals.syslog.add(classsyslog.types.LOGENTRY_INFO, "Exported items cleared from system log.")
            End If

            picprogress.Visible = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reopens the global connection when it points at another file or is not open. A missing
    ''' filter is replaced by a default-constructed one before its clause is built.
    ''' </summary>
    Public Function count(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing, Optional ByVal leaveopen As Boolean = False) As Long
        If SQL.SQL_Database_Filename <> "\SDMemory\ADP400\Databases\syslog.sdf" Or SQL.SQL_Connection.State <> ConnectionState.Open Then
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        End If

        If filteroptions Is Nothing Then
            filteroptions = New classconfig.classlogoptions.classfilteroptions
        End If

        count = SQL.Count("syslog", "i", wheretext(filteroptions))

        If leaveopen = False Then
            SQL.DB_Open(False, "", "")
        End If
    End Function

    ''' <summary>
    ''' Same as the filter overload, but the caller supplies the WHERE text directly.
    ''' </summary>
    Public Function count(ByVal where As String, Optional ByVal leaveopen As Boolean = False) As Long
        If SQL.SQL_Database_Filename <> "\SDMemory\ADP400\Databases\syslog.sdf" Or SQL.SQL_Connection.State <> ConnectionState.Open Then
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        End If

        count = SQL.Count("syslog", "i", where)

        If leaveopen = False Then
            SQL.DB_Open(False, "", "")
        End If
    End Function

    Public Function wheretext(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As String
        Dim useand As Boolean
        Dim first As Boolean
        Dim typeindex As Integer
        Dim typefilter As Boolean
        Dim where As String

        where = ""

        'Set where statement
        first = True
        If filteroptions Is Nothing Then
            filteroptions = New classconfig.classlogoptions.classfilteroptions
        End If

        'From type
        typeindex = 0
        ' Bits 0 to 7 of the type mask become type=1 to type=8, joined with OR inside one pair of
        ' parentheses. A mask of 5, which is bits 0 and 2, gives "(type=1 OR type=3)", that is
        ' calibration or error.
        Do
            If (filteroptions.type And (2 ^ typeindex)) <> 0 Then
                If first = False Then
                    where = where & " OR "
                Else
                    first = False
                    where = "("
                End If

                where = where & "type=" & (typeindex + 1).ToString
            End If
            typeindex += 1
        Loop While typeindex <= 7
        If where <> "" Then
            where = where & ")"
        End If

        'From date
        typefilter = False
        useand = False
        ' A date bound is used only when it is set and not earlier than 1900-01-01. Later clauses
        ' are each appended with a leading " AND".
        If filteroptions.startdate <> Nothing Then
            If filteroptions.startdate >= New Date(1900, 1, 1) Then
                typefilter = True
            End If
        End If
        If filteroptions.enddate <> Nothing Then
            If filteroptions.enddate >= New Date(1900, 1, 1) Then
                useand = True
            End If
        End If
        If typefilter And useand Then
            ' The start bound is a strict greater-than on the start day's date string. The end
            ' bound uses the day after the end date with less-than, so every entry on the end day
            ' itself is included.
            where = where & " AND (datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "' AND datetime<'" & filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
        Else
            If typefilter Then
                where = where & " AND (datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "')"
            Else
                If useand Then
                    where = where & " AND (datetime<'" & filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
                End If
            End If
        End If

        'From user
        If filteroptions.user <> Nothing Then
            If filteroptions.user <> "" Then
                ' Single quotes in the user name are doubled so the name stays one SQL string
                ' literal.
                where = where & " AND (username='" & Replace(filteroptions.user, "'", "''") & "')"
            End If
        End If

        'From exported
        If filteroptions.exported <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
            ' Any option value n above 0 selects exported=n-1, so values 1 and 2 select stored
            ' flags 0 and 1.
            If filteroptions.exported > 0 Then where = where & " AND (exported=" & filteroptions.exported - 1 & ")"
        End If

        'From comment
        If filteroptions.comment <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
            ' A comment counts as present when it is not the empty string, which is the value
            ' every new row receives.
            If filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                where = where & " AND (comment<>'')"
            ElseIf filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                where = where & " AND (comment='')"
            End If
        End If
        Return where
    End Function

    Public Function load(ByVal index As Long, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim count As Long
        Dim action As Boolean
        Dim temp As String
        Dim temparrp As String()
        Dim lo, mid As Long

        temp = ""
        ' Opens the database only when no file name is recorded; otherwise it uses whatever the
        ' global connection has open, so callers loading rows in sequence with leavedbopen must
        ' keep it pointed at syslog.
        If SQL.SQL_Database_Filename = "" Then
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        End If
        count = SQL.Count("syslog", "i", "")

        ' index is a zero-based position in key order. Returns False without loading when
        ' index is not below the row count.
        If index < count Then
            ' From here count is reused as the upper bound of the key search, starting at max(i).
            SQL.Get_Text_Generic("min(i)", "syslog", "i >= 0", temp)
            lo = Convert.ToInt32(temp)
            SQL.Get_Text_Generic("max(i)", "syslog", "i >= 0", temp)
            count = Convert.ToInt32(temp)

            ' Keys may have gaps, so find the smallest key with more than index keys at or below it.
            While lo < count
                ' Example with keys 3, 5 and 9 and index 1: mid 6 has 2 keys at or below it, so hi
                ' becomes 6. Mid 4 has 1, so lo becomes 5. Mid 5 has 2, so hi becomes 5, and the
                ' second key, 5, is loaded.
                mid = (lo + count) \ 2
                If SQL.Count("syslog", "i", "i <= " & mid.ToString) > index Then
                    count = mid
                Else
                    lo = mid + 1
                End If
            End While
            count = lo

            ' The columns come back tab-separated in the order requested, and the array indexes
            ' below depend on that order.
            SQL.Get_Text_Generic("type,datetime,username,text,exported,comment", _
                                 "syslog", "i=" & count.ToString, temp)

            temparrp = temp.Split(vbTab)

            type = Convert.ToInt32(temparrp(0))
            datetime = temparrp(1)

            datestr = datetime.ToString("dd/MM/yy")
            timestr = datetime.ToString("HH:mm:ss")

            username = temparrp(2)
            text = temparrp(3)
            exported = CByte(temparrp(4))
            comment = temparrp(5)

            action = True
        Else
            action = False
        End If

        ' Leaving the connection open lets a caller load many positions without reopening the file
        ' each time.
        If leavedbopen = False Then
            SQL.DB_Open(False, "", "")
        End If

        load = action
    End Function

    Public Sub close()
        'Close database
        SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' Indexes 1 to 7 are the stored types, 0 gives an empty label and 8 gives "Unknown". Any other
    ''' index is out of the arrays' range and throws.
    ''' </summary>
    Public Function typetext(ByVal typeindex As Integer, ByVal shorttext As Boolean) As String
        Dim ltext, stext As String()

        stext = {"", _
                 "Calib.", _
                 "Config.", _
                 "Error", _
                 "Power", _
                 "Info.", _
                 "Security", _
                 "File", _
                 "Unknown"}

        ltext = {"", _
                "Calibration", _
                "Configuration", _
                "Error Message", _
                "Power Status", _
                "Information", _
                "Security", _
                "File Saved", _
                "Unknown"}

        If shorttext Then
            Return stext(typeindex)
        Else
            Return ltext(typeindex)
        End If
    End Function

    ''' <summary>
    ''' Walks the filtered rows the same way as clearfiltered and writes one CSV line each, then
    ''' deletes the row when autoclear is set, or otherwise sets its exported flag to 1. indexexists
    ''' acts as the failure flag: it is set when the writer cannot be opened, or when the header, a
    ''' row or the close fails. Returns True when nothing matches.
    ''' </summary>
    Public Function exporttocsv(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal outputfile As String, _
                                ByVal path As String, ByVal autoclear As Boolean, Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean
        Dim result As Boolean
        Dim noevents As Long
        Dim indexexists As Boolean
        Dim indexactual As String
        Dim eventcount, remaining As Long
        Dim streamout As IO.StreamWriter
        Dim wherecriteria As String
        Dim directoryinfo As IO.DirectoryInfo

        result = True
        indexexists = False
        streamout = Nothing
        indexactual = ""
        wherecriteria = ""
        eventcount = 0
        remaining = 0

        If filteroptions Is Nothing Then
            filteroptions = New classconfig.classlogoptions.classfilteroptions
        End If

        noevents = globals.syslog.count(filteroptions,)

        If noevents > 0 Then
            picprogress.Visible = True

            globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(130), "")

            directoryinfo = New IO.DirectoryInfo(path)

            If directoryinfo.Exists = False Then
                Try
                    directoryinfo.Create()
                Catch ex As Exception
                    result = False
                End Try
            End If

            If indexexists = False Then
                SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then remaining = -1 Else remaining = Long.MaxValue

                Try
                    ' The folder and file name are joined directly, so path must end with a
                    ' separator.
                    streamout = New IO.StreamWriter(path & outputfile)
                Catch ex As Exception
                    indexexists = True
                End Try
            End If

            If indexexists = False Then
                'CSV Column Names
                Try
                    streamout.WriteLine("Index,Date,Time,Type,User,Text,Comment,Exported")
                Catch ex As Exception
                    indexexists = True
                End Try
            End If

            While eventcount < noevents And indexexists = False
                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), _
                             globals.lang.names(303) & globals.lang.names(196), (eventcount + 1).ToString & globals.lang.names(88) & noevents.ToString)
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    wherecriteria = globals.syslog.wheretext(filteroptions) & " and i >= " & remaining.ToString
                    SQL.Get_Text_Generic("min(i)", "syslog", wherecriteria, indexactual)
                Else
                    wherecriteria = "(" & globals.syslog.wheretext(filteroptions) & ") and i <= " & remaining.ToString
                    SQL.Get_Text_Generic("max(i)", "syslog", wherecriteria, indexactual)
                End If

                remaining = Convert.ToInt32(indexactual)

                Dim temparrp As String()
                Dim datetimetemp As DateTime

                ' indexactual is reused to receive the row, which comes back tab-separated as
                ' datetime, type, username, text, comment and exported.
                SQL.Get_Text_Generic("datetime,type,username,text,comment,exported", "syslog", "i=" & remaining.ToString, indexactual)

                temparrp = indexactual.Split(vbTab)

                datetimetemp = DateTime.Parse(temparrp(0))

                ' The numeric type is replaced by its short label before the line is written.
                temparrp(1) = globals.syslog.typetext(Convert.ToInt16(temparrp(1)), True)

                Try
                    ' The first column is the running position in this export, starting at 0, not
                    ' the stored key. Type, user, text and comment are wrapped in double quotes;
                    ' degree signs become apostrophes, and the comment's embedded date is
                    ' reformatted by commentcurrentdate.
                    streamout.WriteLine((eventcount).ToString & "," _
                                        & datetimetemp.ToString(globals.config.datetime.currentdateformat) & "," _
                                        & datetimetemp.ToString("HH:mm:ss") & ",""" _
                                        & temparrp(1) & """,""" _
                                        & temparrp(2) & """,""" _
                                        & temparrp(3).Replace("°", "'") & """,""" _
                                        & commentcurrentdate(temparrp(4)).Replace("°", "'") & """," _
                                        & temparrp(5) _
                                        )
                Catch ex As Exception
                    indexexists = True
                End Try

                ' A row is deleted or marked only after its line has been written, so a failed
                ' write leaves that row untouched.
                If indexexists = False Then
                    If autoclear Then
                        clearindividual(CInt(remaining))
                    Else
                        SQL.Set_Text_Generic("exported", "syslog", "i=" & remaining.ToString, 1)
                    End If
                End If

                eventcount += 1
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then remaining += 1 Else remaining -= 1
            End While

            ' The global connection closes before the stream, and a failure to close the stream
            ' also counts as an export failure.
            SQL.DB_Open(False, "", "")

            Try
                streamout.Close()
            Catch ex As Exception
                indexexists = True
            End Try

            ' On any write failure the user sees an error dialog and the function returns False.
            If indexexists = True Then
                globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(282), globals.lang.keyrefsmuli(0, 0, 0, 16), 9, False, False, False, False, False, False, False)
                result = False
            Else
                result = True
            End If

            picprogress.Visible = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' The comment is quoted with its single quotes doubled. Success means Set_Text_Generic
    ''' returned a nonzero value.
    ''' </summary>
    Public Function addcomment(ByVal index As Long, ByVal comment As String, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim result As Integer

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        result = SQL.Set_Text_Generic("comment", "syslog", "i=" & index.ToString, "'" & Replace(comment, "'", "''") & "'")
        If leavedbopen = False Then
            SQL.DB_Open(False, "", "")
        End If

        Return (result <> 0)
    End Function

    ''' <summary>
    ''' For a comment holding an 8-character date right after its first comma, rebuilds it with that
    ''' date passed through datestrformat. With the comma at position 5, characters 6 to 13 are
    ''' replaced and the text from 14 on is kept. Comments shorter than 17 characters, without a
    ''' comma, or with fewer than 8 characters after the comma are returned unchanged.
    ''' </summary>
    Public Function commentcurrentdate(ByVal comment As String) As String
        Dim newcomment As String
        newcomment = comment
        Dim oldate, newdate As String

        If comment <> "" Then
            If comment.Contains(",") = True And comment.Length >= 17 And comment.IndexOf(",") + 9 <= comment.Length Then
                oldate = comment.Substring(comment.IndexOf(",") + 1, 8)
                newdate = globals.config.datetime.datestrformat(oldate)
                newcomment = comment.Substring(0, comment.IndexOf(",") + 1) & newdate & comment.Substring(comment.IndexOf(",") + 9)
            End If
        End If

        Return newcomment
    End Function

    ''' <summary>
    ''' noevents returns the total row count to the caller. At LIMITEVENTS or more the full dialog
    ''' is shown and the result is True. From WARNEVENTS up, the warning dialog sets True unless it
    ''' returns 8. Below WARNEVENTS nothing is shown and the result is False.
    ''' </summary>
    Public Function capacitywarnings(Optional ByRef noevents As Long = 0) As Boolean
        Dim result As Boolean

        result = False

        'warning & error notifications
        noevents = globals.syslog.count()
        If noevents >= LIMITEVENTS Then
            globals.msgpopup.showdialog(globals.lang.names(196), _
                                        globals.lang.dialogsnext(637, 4) & vbCrLf & vbCrLf _
                                        & globals.lang.dialogsnext(642, 2), _
                                        globals.lang.keyrefsmuli(0, 0, 0, 16), 9, False, False, False, False, False, False, False)

            ' Logging that the dialog was shown adds one more row to the table being checked.
            globals.syslog.add(classsyslog.types.LOGENTRY_INFO, "System Log full message displayed.")
            result = True
        ElseIf noevents >= WARNEVENTS Then
            If globals.msgpopup.showdialog(globals.lang.names(13), _
                                           globals.lang.dialogsnext(645, 3) & vbCrLf & vbCrLf _
                                           & globals.lang.dialogsnext(642, 2), _
                                           globals.lang.keyrefsmuli(0, 0, 0, 16), 3, False, False, False, False, False, False, False) <> 8 Then
                result = True
            End If

            globals.syslog.add(classsyslog.types.LOGENTRY_INFO, "System Log approaching full message displayed.")
        End If

        Return result
    End Function
End Class
