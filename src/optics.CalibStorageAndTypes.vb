' Holds the data types for optical calibration and measurement results, and the code that stores
' them in local database files through the SQL helper. A calibration keeps three records, current,
' last and factory, stored as rows of the items table with type 0, 1 and 2. The count field is 1
' when only current is held and 2 when last is held too. load fills the records from that table
' and save writes them back with the shared wavelength constant. backup and undo move the current
' and last records in memory and in the table together, so the two stay matched.
Partial Public Module optics

#Region "class definitions"
    Partial Public Class classresult
        Partial Public Class classsignature
            Public name As String
            Public type As String
            Public result As signresult
            Public comment As String
            Public datetime As DateTime
            ''' <summary>
            ''' Stored as its byte value by save, so notsigned is 0, fail is 1 and pass is 2.
            ''' </summary>
            Public Enum signresult As Byte
                notsigned = 0
                fail
                pass
            End Enum
            ''' <summary>
            ''' Returns the English word when inenglish is True, otherwise the matching entry from
            ''' the lang tables, lowercased in both branches. Any value that is neither pass nor
            ''' fail, including notsigned, falls to the last branch.
            ''' </summary>
            Public Function resultstring(Optional ByVal inenglish As Boolean = False) As String
                If result = classresult.classsignature.signresult.pass Then
                    If inenglish = True Then
                        resultstring = "pass"
                    Else
                        resultstring = lang.keyrefs(50).ToLower
                    End If
                ElseIf result = classresult.classsignature.signresult.fail Then
                    If inenglish = True Then
                        resultstring = "fail"
                    Else
                        resultstring = lang.keyrefs(51).ToLower
                    End If
                Else
                    If inenglish = True Then
                        resultstring = "not signed"
                    Else
                        resultstring = lang.values(181).ToLower
                    End If
                End If
            End Function
            ''' <summary>
            ''' Builds column names by putting objectname in front of a fixed suffix. For objectname
            ''' "zero" it writes zero, zerotype, zeroresult, zerocomment and zerodate on the results
            ''' row whose i column equals i. Returns the Edit_Table result. Passing keepopen True
            ''' leaves the database open so that later saves can reuse the connection.
            ''' </summary>
            Public Function save(ByVal objectname As String, ByVal i As Long, ByVal keepopen As Boolean) As Boolean
                save = False
                SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")
                Dim table As String = "results"
                Dim columns As String = objectname & "='" & _
                                        SQL.FormatString(Me.name) & "'," & _
                                        objectname & "type='" & _
                                        SQL.FormatString(Me.type) & "'," & _
                                        objectname & "result=" & _
                                        CByte(Me.result).ToString & "," & _
                                        objectname & "comment='" & _
                                        SQL.FormatString(Me.comment) & "'," & _
                                        objectname & "date='" & _
                                        SQL.FormatDateAsString(Me.datetime) & "'"
                save = SQL.Edit_Table(table, columns, "i=" & i.ToString)
                If keepopen = False Then SQL.DB_Open(False, "", "")
            End Function
        End Class
        Public Enum outputmodes As Integer
            columnsonly = 0
            dataonly = 1
            columndata = 2
            columnsonlycsv = 3
            dataonlycsv = 4
        End Enum
    End Class
    Public Class classstatresult
        ''' <summary>
        ''' The upper bound of 10 gives eleven slots, indexed 0 to 10.
        ''' </summary>
        Public measurement(10) As classresult
        Public count As Byte
    End Class
    Public Class classworkings
        Public phase As Double
        Public phasezero As Double
        Public phaseod As Double
        Public phaserange As Double
        Public phasetc As Double
        Public phasespan As Double
        Public phasemulti As Double
        Public degree As Double
        Public cancelled As Byte
        Public errorcode As Byte
        ''' <summary>
        ''' Bounds of 7 give eight readings per array, and consts(6) gives seven values.
        ''' </summary>
        Public temprt(7) As Single
        Public tempdegcunscaled(7) As Single
        Public tempdegc(7) As Single
        Public consts(6) As Single
    End Class
    Public Class classcalib
        Public Class classcalibitem
            Public type As Integer
            Public info As String
            Public vledsp As Double
            Public spanaim As Double
            Public spanconst As Double
            Public lastzerodate As String
            Public lastzeroby As String
            Public lastzerodetails As String
            Public lastzeroaim As Double
            Public lastspandate As String
            Public lastspanby As String
            Public lastspandetails As String
            Public lastspanaim As Double
            Public lastspanday As DateTime
            Public Sub New()
                Me.initialise()
            End Sub
            ''' <summary>
            ''' With justthedetails False, resets the optical constants and puts a placeholder span
            ''' date. With True, it keeps vledsp, spanaim and spanconst and stamps lastspandate with
            ''' the current time, in the configured date format followed by HH:mm. Both paths reset
            ''' the last-span author, aim and details. The zero fields are never touched here.
            ''' </summary>
            Public Sub initialise(Optional ByVal justthedetails As Boolean = False)
                If justthedetails = False Then
                    Me.vledsp = 2.3
                    Me.spanaim = 33.6
                    Me.spanconst = 1.0#
                    Me.lastspandate = "--/--/-- --:--"
                Else
                    Dim dt As DateTime = Now
                    Me.lastspandate = dt.ToString(config.datetime.dateformatstring(0)) & " " & dt.ToString("HH:mm")
                End If
                Me.lastspanby = "factory"
                Me.lastspanaim = 33.6
                Me.lastspandetails = "-"
            End Sub
            Public Enum outputmodes As Integer
                columnsonly = 0
                dataonly = 1
                columndata = 2
            End Enum
            ''' <summary>
            ''' The three modes list the same eleven fields in the same order, and load depends on
            ''' that order. columnsonly and dataonly pair up for Add_To_Table, and the last mode
            ''' gives name=value pairs for Edit_Table. Text fields are single-quoted, and only the
            ''' author and details text pass through SQL.FormatString.
            ''' </summary>
            Public Function output(ByVal outputmode As outputmodes) As String
                If outputmode = outputmodes.columnsonly Then
                    output = "vledsp,spanaim,spanconst,"
                    output = output & "lastzerodate,lastzeroby,lastzerodetails,lastzeroaim,"
                    output = output & "lastspandate,lastspanby,lastspandetails,lastspanaim"
                ElseIf outputmode = outputmodes.dataonly Then
                    output = Me.vledsp.ToString & ","
                    output = output & Me.spanaim.ToString & ","
                    output = output & Me.spanconst.ToString & ","
                    output = output & "'" & Me.lastzerodate & "',"
                    output = output & "'" & SQL.FormatString(Me.lastzeroby) & "',"
                    output = output & "'" & SQL.FormatString(Me.lastzerodetails) & "',"
                    output = output & Me.lastzeroaim.ToString & ","
                    output = output & "'" & Me.lastspandate & "',"
                    output = output & "'" & SQL.FormatString(Me.lastspanby) & "',"
                    output = output & "'" & SQL.FormatString(Me.lastspandetails) & "',"
                    output = output & Me.lastspanaim.ToString
                Else
                    output = "vledsp=" & Me.vledsp.ToString & ","
                    output = output & "spanaim=" & Me.spanaim.ToString & ","
                    output = output & "spanconst=" & Me.spanconst.ToString & ","
                    output = output & "lastzerodate='" & Me.lastzerodate & "',"
                    output = output & "lastzeroby='" & SQL.FormatString(Me.lastzeroby) & "',"
                    output = output & "lastzerodetails='" & SQL.FormatString(Me.lastzerodetails) & "',"
                    output = output & "lastzeroaim=" & Me.lastzeroaim.ToString & ","
                    output = output & "lastspandate='" & Me.lastspandate & "',"
                    output = output & "lastspanby='" & SQL.FormatString(Me.lastspanby) & "',"
                    output = output & "lastspandetails='" & SQL.FormatString(Me.lastspandetails) & "',"
                    output = output & "lastspanaim=" & Me.lastspanaim.ToString
                End If
            End Function
        End Class
        Public current As New classcalibitem
        Public last As New classcalibitem
        Public factory As New classcalibitem
        Public count As Byte
        Public wavconst As Double
        Public methodselectedbeforespan As Integer
        ''' <summary>
        ''' Resets all three records and sets count to 1, then rebuilds the items table as exactly
        ''' two rows: type 0 and type 2. Both rows are written from calib.current's values, so the
        ''' stored factory row starts equal to current. No type 1 row exists afterwards, which
        ''' matches count 1.
        ''' </summary>
        Public Sub initialise(Optional ByVal justthedetails As Boolean = False)
            Me.current.initialise(justthedetails)
            Me.last.initialise(justthedetails)
            Me.factory.initialise(justthedetails)
            Me.count = 1
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<database-password>")
            SQL.Delete_All("items")
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalibitem.outputmodes.columnsonly), "0," & calib.current.output(classcalibitem.outputmodes.dataonly))
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalibitem.outputmodes.columnsonly), "2," & calib.current.output(classcalibitem.outputmodes.dataonly))
            SQL.DB_Open(False, "", "")
        End Sub
        ''' <summary>
        ''' Copies only the span-related fields from factory into current, leaving the zero fields
        ''' as they were. Sets lastspanday to Date.MaxValue instead of copying it. Resets and saves
        ''' the warning frequency in config. The items table is not written here, so save must
        ''' follow for the change to persist.
        ''' </summary>
        Public Sub factorysettings()
            Me.current.type = Me.factory.type
            Me.current.info = Me.factory.info
            Me.current.vledsp = Me.factory.vledsp
            Me.current.spanaim = Me.factory.spanaim
            Me.current.spanconst = Me.factory.spanconst
            Me.current.lastspanaim = Me.factory.lastspanaim
            Me.current.lastspanby = Me.factory.lastspanby
            Me.current.lastspandate = Me.factory.lastspandate
            Me.current.lastspanday = Date.MaxValue
            Me.current.lastspandetails = Me.factory.lastspandetails
            config.calib.warningfreq = 0
            config.calib.save(True)
            calib.count = 1
        End Sub
        ''' <summary>
        ''' Reads up to three rows from items, requesting type first so that solutions(0, r) is the
        ''' type and solutions(1..11, r) follow the output column order. Each row fills calib's
        ''' record for its type: 0 goes to current, 1 to last and anything else to factory. count
        ''' ends as the highest of 1 or 2 seen, or stays 0 if neither row appears. Returns True only
        ''' if both the items read and the wavconst lookup succeed.
        ''' </summary>
        Public Function load() As Boolean
            load = False
            Dim wavconststr As String = ""
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<database-password>")
            Dim tempgood As Boolean
            Dim solutions(50, 3) As String
            Dim fieldcount As Integer
            Dim recordcount As Integer
            tempgood = SQL.Get_Table("items", solutions, fieldcount, recordcount, "", "type," & Me.current.output(classcalibitem.outputmodes.columnsonly), "")
            If tempgood = True Then
                Dim i As Integer = 0
                Dim item As classcalib.classcalibitem = New classcalib.classcalibitem
                Me.count = 0
                Do While i < recordcount And i < 3
                    If CInt(solutions(0, i)) = 0 Then
                        ' This points item at calib's own record, so the assignments below
                        ' overwrite that record, not the new instance made above.
                        item = calib.current
                        If Me.count < 1 Then Me.count = 1
                    ElseIf CInt(solutions(0, i)) = 1 Then
                        item = calib.last
                        If Me.count < 2 Then Me.count = 2
                    Else
                        item = calib.factory
                    End If
                    item.type = CInt(solutions(0, i))
                    item.info = ""
                    item.vledsp = CDbl(solutions(1, i))
                    item.spanaim = CDbl(solutions(2, i))
                    item.spanconst = CDbl(solutions(3, i))
                    item.lastzerodate = solutions(4, i)
                    item.lastzeroby = solutions(5, i)
                    item.lastzerodetails = solutions(6, i)
                    item.lastzeroaim = CDbl(solutions(7, i))
                    item.lastspandate = solutions(8, i)
                    item.lastspanby = solutions(9, i)
                    item.lastspandetails = solutions(10, i)
                    item.lastspanaim = CDbl(solutions(11, i))
                    ' A span date that fails to parse, such as the "--/--/-- --:--" placeholder if
                    ' convertdatestrtodate rejects it, falls back to the present time.
                    If convertdatestrtodate(item.lastspandate, item.lastspanday) = False Then
                        item.lastspanday = Now
                    End If
                    i += 1
                Loop
            End If
            load = tempgood
            tempgood = SQL.Get_Text_Generic("value", "config", "lookup='calib_wavconst'", wavconststr) <> 0
            If tempgood = True Then calib.wavconst = Convert.ToDouble(wavconststr)
            load = load And tempgood
            SQL.DB_Open(False, "", "")
        End Function
        ''' <summary>
        ''' Each step runs only if the previous one returned True, so the first failure skips the
        ''' remaining writes. The database is still closed afterwards. The column widths are ensured
        ''' before any write, so longer details text fits. The instrument save for the 850
        ''' wavelength runs regardless and does not change the return value.
        ''' </summary>
        Public Function save() As Boolean
            save = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<database-password>")
            If save Then save = SQL.Ensure_ColumnWidth("items", "lastzerodetails", 100)
            If save Then save = SQL.Ensure_ColumnWidth("items", "lastspandetails", 130)
            If save = True Then
                save = SQL.Edit_Table("items", calib.current.output(classcalibitem.outputmodes.columndata), "type=0")
                If save = True Then
                    ' With count 1 there is no last record in memory. If the table holds more than
                    ' two rows, the leftover type 1 row is deleted so the table matches memory.
                    If Me.count > 1 Then
                        save = SQL.Edit_Table("items", calib.last.output(classcalibitem.outputmodes.columndata), "type=1")
                    ElseIf SQL.Count("items", "type", "") > 2 Then
                        save = SQL.Delete("items", "type=1")
                    End If
                End If
                If save = True Then save = SQL.Edit_Table("items", calib.factory.output(classcalibitem.outputmodes.columndata), "type=2")
                If save = True Then save = SQL.Edit_Table("config", "value=" & calib.wavconst.ToString, "lookup='calib_wavconst'")
            End If
            SQL.DB_Open(False, "", "")
            If instrument.wavelength = 850 Then
                instrument.save()
            End If
        End Function
        ''' <summary>
        ''' Copies current's span fields and type into last in memory, then changes the table in the
        ''' same way. First it deletes the old type 1 row, then relabels the type 0 row as type 1,
        ''' then inserts a fresh type 0 row from current. Deleting first prevents two type 1 rows
        ''' from existing after the relabel.
        ''' </summary>
        Public Sub backup()
            Me.last.type = Me.current.type
            Me.last.info = Me.current.info
            Me.last.vledsp = Me.current.vledsp
            Me.last.spanaim = Me.current.spanaim
            Me.last.spanconst = Me.current.spanconst
            Me.last.lastspanaim = Me.current.lastspanaim
            Me.last.lastspanby = Me.current.lastspanby
            Me.last.lastspandate = Me.current.lastspandate
            Me.last.lastspanday = Me.current.lastspanday
            Me.last.lastspandetails = Me.current.lastspandetails
            Me.count = 2
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<database-password>")
            SQL.Delete("items", "type=1")
            SQL.Edit_Table("items", "type=1", "type=0")
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalibitem.outputmodes.columnsonly), "0," & calib.current.output(classcalibitem.outputmodes.dataonly))
            SQL.DB_Open(False, "", "")
        End Sub
        ''' <summary>
        ''' Reverses backup. The span fields of last are copied back into current and count drops to
        ''' 1. In the table, the type 0 row is deleted before the type 1 row is relabelled as 0, so
        ''' exactly one type 0 row remains and no type 1 row remains.
        ''' </summary>
        Public Sub undo()
            Me.current.type = Me.last.type
            Me.current.info = Me.last.info
            Me.current.vledsp = Me.last.vledsp
            Me.current.spanaim = Me.last.spanaim
            Me.current.spanconst = Me.last.spanconst
            Me.current.lastspanaim = Me.last.lastspanaim
            Me.current.lastspanby = Me.last.lastspanby
            Me.current.lastspandate = Me.last.lastspandate
            Me.current.lastspanday = Me.last.lastspanday
            Me.current.lastspandetails = Me.last.lastspandetails
            Me.count = 1
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<database-password>")
            SQL.Delete("items", "type=0")
            SQL.Edit_Table("items", "type=0", "type=1")
            SQL.DB_Open(False, "", "")
        End Sub
    End Class
    Public Enum calmodes As Byte
        zero = 0
        span
        autocal
    End Enum
    Public Enum resultreadtypes As Byte
        measurement = 0
        zero
        span
    End Enum
    Public Enum enumsaved As Byte
        noreading = 0
        stabilising
        readingtaken
        readingsaved
        readingzeroed
        readingspanned
    End Enum
#End Region

End Module
