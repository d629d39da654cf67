' Holds the instrument's service record and its recommended service interval, and turns them into
' due dates and display text. load reads one service-history row from the instrument database into
' a new event and stores it as the shared maintenance object's lastservice. The first time, it
' creates the table with a default row instead. The interval is kept separately in the
' configuration database under one lookup key, through load_recommendedfrequency and
' save_recommendedfrequency. duedate, overdue, soon and daysuntilnextdue all derive from
' lastservice.timedate plus the interval, so both should be loaded before they are queried.
Imports System.Text
Imports System.Data.SqlServerCe
Public Class classMaintenance
    Public serviceinspection As New classServiceInspection

    ''' <summary>
    ''' The result is True when the servicehistory table was found; when it was missing, the result
    ''' is whatever Create_Table returned. In the create branch, a row with i=0 filled from a
    ''' default classEvent is inserted, so that default becomes lastservice and save() later has a
    ''' row to edit. Passing keepopen True leaves the instrument database open for the caller's next
    ''' query.
    ''' </summary>
    Public Function load(ByVal i As Long, Optional ByVal keepopen As Boolean = False) As Boolean
        Dim rows As Integer
        Dim table(,) As String
        Dim status As Boolean
        Dim ev As classServiceInspection.classEvent
        Dim cols As Integer
        Dim found As Boolean
        Dim fields() As String
        Dim text As String = ""
        ev = New classServiceInspection.classEvent
        DB_Open(True, "\SDMemory\ADP400\Databases\instrument.sdf", "DB_PASSWORD")
        ReDim table(10, 10)
        rows = 0
        cols = 0
        ' Only the found flag drives the branch below.
        found = Get_Table("servicehistory", table, rows, cols, "", "*", "")
        If found = False Then
            ' The text columns date through reportno follow the same order as output(0), which
            ' both the insert below and the read in the other branch rely on.
            text = "i bigint, datetime float, date nvarchar(10), time nvarchar(8), engineer nvarchar(100), "
            text = text & "authorisation nvarchar(100), company nvarchar(100), contact nvarchar(100), reportno nvarchar(100)"
            found = Create_Table("servicehistory", text)
            ' Inserts i=0 followed by the default event's quoted values from output(1), which line
            ' up with the column names from output(0).
            Add_To_Table("servicehistory", "i," & ev.output(0), "0," & ev.output(1))
        Else
            ' Reads the output(0) columns of row i as one tab-separated string, so fields(0) to
            ' fields(6) are date, time, engineer, authorisation, company, contact and reportno.
            Get_Text_Generic(ev.output(0), "servicehistory", "i=" & i.ToString, text)
            fields = text.Split(Chr(9))
            ' output stores date and time as separate dd/MM/yy and HH:mm:ss strings, so they are
            ' rejoined with a space before parsing. An unparsable pair falls back to the current
            ' time rather than failing the load.
            If Not convertdatestrtodate(fields(0) & " " & fields(1), ev.timedate) Then ev.timedate = Now
            ev.engineer = fields(2)
            ' Authorisation is stored as the enum's numeric text, so CByte turns it back into the
            ' Byte-based enumengineerauthorisation.
            ev.engineerauthorisation = CByte(fields(3))
            ev.engineercompany = fields(4)
            ev.engineercontact = fields(5)
            ev.reportno = fields(6)
        End If
        status = found
        ' Assigns through the shared maintenance instance rather than through Me, so the event is
        ' visible wherever that instance is used.
        maintenance.serviceinspection.lastservice = ev
        If Not keepopen Then DB_Open(False, "", "")
        Return status
    End Function

    Public Class classServiceInspection
        Enum enumrecommendedfreqency
            none
            month1
            month2
            quarterly
            halfyear
            annually
            month18
            year2
        End Enum

        ''' <summary>
        ''' Until load replaces it, this is a default event stamped at construction time, so any due
        ''' date computed before loading counts from then.
        ''' </summary>
        Public lastservice As New classEvent
        ''' <summary>
        ''' Ordinal order matters: overdue, soon and daysuntilnextdue treat any value above none as
        ''' scheduled, and recommendedfrequencystring matches on these integers.
        ''' </summary>
        Public recommendedfrequency As enumrecommendedfreqency = enumrecommendedfreqency.none

        Public Class classEvent
            ''' <summary>
            ''' Written to the database as its number text (0, 1 or 2) by output and OutputToString.
            ''' </summary>
            Enum enumengineerauthorisation As Byte
                joepublic
                authorised
                official
            End Enum
            Public timedate As Date = Now
            Public engineer As String = "-"
            Public engineerauthorisation As enumengineerauthorisation = enumengineerauthorisation.official
            Public engineercompany As String = "Example Instruments Ltd"
            Public engineercontact As String = "+44 (0) 1632 960000"
            Public reportno As String = "-"

            Sub New()

            End Sub

            Sub New(ByVal _timedate As Date, _
                    ByVal _engineer As String, _
                    ByVal _engineerauthorisation As enumengineerauthorisation, _
                    ByVal _engineercompany As String, _
                    ByVal _engineercontact As String, _
                    ByVal _reportno As String)
                timedate = _timedate
                engineer = _engineer
                engineerauthorisation = _engineerauthorisation
                engineercompany = _engineercompany
                engineercontact = _engineercontact
                reportno = _reportno
            End Sub

            ''' <summary>
            ''' Field-by-field copy, so the target keeps its own identity; source is only read.
            ''' </summary>
            Public Sub Copy(ByRef source As classEvent)
                timedate = source.timedate
                engineer = source.engineer
                engineerauthorisation = source.engineerauthorisation
                engineercompany = source.engineercompany
                engineercontact = source.engineercontact
                reportno = source.reportno
            End Sub

            ''' <summary>
            ''' Produces a tab-separated line with timedate in the culture's default format and
            ''' authorisation as its number; unlike output, it applies no quoting or escaping.
            ''' </summary>
            Public Function OutputToString() As String
                Dim text As String = ""
                text = timedate.ToString & vbTab
                text = text & engineer & vbTab
                text = text & CInt(engineerauthorisation).ToString & vbTab
                text = text & engineercompany & vbTab
                text = text & engineercontact & vbTab
                text = text & reportno
                Return text
            End Function

            ''' <summary>
            ''' Always updates the row with i=0 using the output(2) assignment list, matching the
            ''' row that load inserts when it creates the table.
            ''' </summary>
            Public Function save() As Boolean
                DB_Open(True, "\SDMemory\ADP400\Databases\instrument.sdf", "DB_PASSWORD")
                Edit_Table("servicehistory", Me.output(2), "i=" & 0)
                DB_Open(False, "", "")
            End Function

            ''' <summary>
            ''' Builds SQL fragments in three shapes that share one column order: mode 0 gives the
            ''' column names, mode 1 a quoted value list for an insert, and any other mode a
            ''' comma-separated assignment list for an update. Engineer, company, contact and report
            ''' number pass through SQL.FormatString before quoting, while date, time and
            ''' authorisation are generated by the code and quoted as they are.
            ''' </summary>
            Public Function output(ByVal outputmode As Byte) As String
                ' '0: format strings
                Dim text As String = ""
                If outputmode = 0 Then
                    'Queries and tables
                    text = "date,time,engineer,authorisation,company,contact,reportno"
                ElseIf outputmode = 1 Then
                    'Add values
                    text = "'" & timedate.ToString("dd/MM/yy") & "',"
                    text = text & "'" & timedate.ToString("HH:mm:ss") & "',"
                    text = text & "'" & SQL.FormatString(engineer) & "',"
                    text = text & "'" & CInt(engineerauthorisation).ToString & "',"
                    text = text & "'" & SQL.FormatString(engineercompany) & "',"
                    text = text & "'" & SQL.FormatString(engineercontact) & "',"
                    text = text & "'" & SQL.FormatString(reportno) & "'"
                Else
                    'Conditions
                    text = "date='" & timedate.ToString("dd/MM/yy") & "',"
                    text = text & "time='" & timedate.ToString("HH:mm:ss") & "',"
                    text = text & "engineer='" & SQL.FormatString(engineer) & "',"
                    text = text & "authorisation='" & CInt(engineerauthorisation).ToString & "',"
                    text = text & "company='" & SQL.FormatString(engineercompany) & "',"
                    text = text & "contact='" & SQL.FormatString(engineercontact) & "',"
                    text = text & "reportno='" & SQL.FormatString(reportno) & "'"
                End If
                Return text
            End Function
        End Class

        ''' <summary>
        ''' freq 99 is a sentinel meaning use the current recommendedfrequency; any other value is
        ''' compared with the enum ordinals, so passing 3 yields the quarterly text. inenglish
        ''' selects fixed English strings, otherwise the text comes from the lang tables. none and
        ''' any value outside the enum fall to Case Else.
        ''' </summary>
        Public Function recommendedfrequencystring(Optional ByVal freq As Byte = 99, Optional ByVal inenglish As Boolean = False) As String
            If freq = 99 Then freq = CInt(recommendedfrequency)
            If inenglish = True Then
                Select Case freq
                    Case CInt(enumrecommendedfreqency.month1) : Return "Once a month"
                    Case CInt(enumrecommendedfreqency.month2) : Return "Once every 2 months"
                    Case CInt(enumrecommendedfreqency.quarterly) : Return "Quarterly"
                    Case CInt(enumrecommendedfreqency.halfyear) : Return "Once every six months"
                    Case CInt(enumrecommendedfreqency.annually) : Return "Annually"
                    Case CInt(enumrecommendedfreqency.month18) : Return "Once every 18 months"
                    Case CInt(enumrecommendedfreqency.year2) : Return "Once every 2 years"
                    Case Else : Return "None"
                End Select
            Else
                Select Case freq
                    Case CInt(enumrecommendedfreqency.month1) : Return lang.dialogs(456)
                    Case CInt(enumrecommendedfreqency.month2) : Return lang.dialogs(457)
                    Case CInt(enumrecommendedfreqency.quarterly) : Return lang.dialogs(458)
                    Case CInt(enumrecommendedfreqency.halfyear) : Return lang.dialogs(459)
                    Case CInt(enumrecommendedfreqency.annually) : Return lang.dialogs(460)
                    Case CInt(enumrecommendedfreqency.month18) : Return lang.dialogs(461)
                    Case CInt(enumrecommendedfreqency.year2) : Return lang.dialogs(462)
                    ' Capitalises only the first character of the lang value and keeps the rest
                    ' unchanged.
                    Case Else : Return lang.values(7).Substring(0, 1).ToUpper & lang.values(7).Substring(1)
                End Select

            End If
        End Function

        ''' <summary>
        ''' Adds the interval to the last service time with calendar arithmetic, so month18 is
        ''' AddMonths(18), and AddMonths clamps to the last day of a shorter month. none shares Case
        ''' Else with year2 and yields two years, which is why the callers below check for none
        ''' before using the result.
        ''' </summary>
        Public Function duedate() As Date
            Select Case recommendedfrequency
                Case enumrecommendedfreqency.month1 : Return lastservice.timedate.AddMonths(1)
                Case enumrecommendedfreqency.month2 : Return lastservice.timedate.AddMonths(2)
                Case enumrecommendedfreqency.quarterly : Return lastservice.timedate.AddMonths(3)
                Case enumrecommendedfreqency.halfyear : Return lastservice.timedate.AddMonths(6)
                Case enumrecommendedfreqency.annually : Return lastservice.timedate.AddYears(1)
                Case enumrecommendedfreqency.month18 : Return lastservice.timedate.AddMonths(18)
                Case Else : Return lastservice.timedate.AddYears(2)
            End Select
        End Function

        ''' <summary>
        ''' Compares against the clock on every call, so the answer can change with no change of
        ''' state.
        ''' </summary>
        Public Function overdue() As Boolean
            If recommendedfrequency > enumrecommendedfreqency.none Then
                If Now > duedate() Then Return True Else Return False
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' True once now passes duedate minus period, and it stays True after the due date itself.
        ''' With a period of seven days, it turns True one week before duedate.
        ''' </summary>
        Public Function soon(ByVal period As TimeSpan) As Boolean
            If recommendedfrequency > enumrecommendedfreqency.none Then
                If Now > duedate.Subtract(period) Then Return True Else Return False
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' When overdue, the day count runs from the due date to now; otherwise it runs from now to
        ''' the due date. The long forms insert that count into a lang format string, and the short
        ''' forms use fixed English text.
        ''' </summary>
        Public Function daysuntilnextdue(Optional ByVal shorttext As Boolean = False) As String
            Dim txt As New Text.StringBuilder
            Dim output As String = ""
            If recommendedfrequency > enumrecommendedfreqency.none Then
                If overdue() Then
                    If shorttext = True Then
                        output = "Overdue"
                    Else
                        txt.AppendFormat(lang.dialogsnext(442, 1), DateDiff(DateInterval.Day, duedate, Now).ToString)
                        output = txt.ToString
                    End If
                Else
                    If shorttext = True Then
                        output = DateDiff(DateInterval.Day, Now, duedate) & " days"
                    Else
                        txt.AppendFormat(lang.dialogsnext(445, 2), DateDiff(DateInterval.Day, Now, duedate).ToString)
                        output = txt.ToString
                    End If
                End If
            Else
                If shorttext = True Then output = "Not scheduled" Else output = lang.dialogsnext(448, 1)
            End If
            Return output
        End Function

        ''' <summary>
        ''' When no row exists, the current in-memory value is inserted as the initial setting, so a
        ''' fresh configuration starts from none. The result is True when a row was found or
        ''' inserted.
        ''' </summary>
        Public Function load_recommendedfrequency() As Boolean
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
            Dim value As String = ""
            Dim status As Boolean
            Dim count As Integer = Get_Text_Generic("value", "config", "lookup='" & "service_recommendedservicefrequency'", value)
            If count = 0 Then
                count = Add_To_Table("config", "lookup,value", "'" & "service_recommendedservicefrequency" & "'," & "'" & CInt(recommendedfrequency).ToString & "'")
            Else
                ' The stored text is the enum's integer; non-numeric text makes CInt throw.
                recommendedfrequency = CInt(value)
            End If
            status = (count <> 0)

            DB_Open(False, "", "")
            Return status
        End Function

        ''' <summary>
        ''' Returns True when Set_Text_Generic returns a non-zero value.
        ''' </summary>
        Public Function save_recommendedfrequency() As Boolean
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
            Dim value As String = ""
            Dim status As Boolean = CBool(Set_Text_Generic("value", "config", "lookup='" & "service_recommendedservicefrequency'", CInt(recommendedfrequency).ToString))
            DB_Open(False, "", "")
            Return status
        End Function


    End Class
End Class
