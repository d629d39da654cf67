' Holds one polarimeter reading with its method, limits and signatures. It turns the reading into
' matching column and value lists for the results database table, and into a line-per-field serial
' text. It stores, reloads and deletes rows by the numeric index i, and checks the reading against
' the method's limits. Module-level routines zero and span the sensor, stamp the shared
' calib.current record, log to syslog and save calibration. Spanning runs in order:
' directcalibration gathers the target value, executespan derives the span constant, then calcpol
' recomputes with it and the calibration is saved and sent to the sensor.
Imports System.Math
Imports System.Threading

Partial Public Module optics

    Partial Public Class classresult
        ''' <summary>
        ''' savetodatabase sets this to max(i)+1 of the table, or 0 when the table is empty; every
        ''' load and delete addresses a row by it.
        ''' </summary>
        Public i As Long 'datbase record number
        Public exported As Byte
        Public saved As enumsaved
        Public readtype As resultreadtypes

        'Reading data elements
        Public reading As Double
        Public numformat As Integer
        ''' <summary>
        ''' copycontents reads index 5, so the array needs at least six elements; output and the
        ''' serial form only write indices 0 to 4.
        ''' </summary>
        Public temp() As Single 'sample, body, block, -(water start), -(water end)
        Public misc() As Double 'voff, pref, offlog, lag, cs (calibrated signal)
        Public batch As String
        Public user As String
        Public time As String
        Public vdate As String
        Public method As classmethods.classmethod
        Public equation As Byte
        Public limitcount As Byte 'number of valid limits in method to check against reading
        Public limlo As Byte ' bit wise byte indicating which readings were below the LO limit
        Public limhi As Byte ' bit wise byte indicating which readings were above the HI limit

        Public secreading As Double
        Public secnumformat As Integer
        ''' <summary>
        ''' Indices 0 to 6 are read by copycontents and output, so the array needs at least seven
        ''' elements.
        ''' </summary>
        Public eqconsts() As Single 'rg, tt, a, b, c, d, ---      rg tt ac ad ae af rg
        Public tubelength As Single
        Public od As Single
        Public stabstatus As String

        Public datenum As Date

        Public lastzero As String
        Public lastspan As String
        Public software As String
        Public serialno As String
        Public model As String
        Public location As String
        Public servicestatus As String

        Public signaturesubmitter As classsignature
        Public signaturereviewer As classsignature
        Public signatureapprover As classsignature

        Public usertype As String
        ''' <summary>
        ''' Expects all three signature objects to exist; a Nothing signature makes the call fail.
        ''' </summary>
        Public Sub signatureclearall()
            Me.signaturesubmitter.clear()
            Me.signaturereviewer.clear()
            Me.signatureapprover.clear()
        End Sub

        Public Function rdate() As String
            Return config.datetime.datestrformat(vdate)
        End Function
        ''' <summary>
        ''' Scales tubelength down by a factor of 100, e.g. 200 gives 2.
        ''' </summary>
        Public Function tubelengthdm() As Single
            Return tubelength / 100
        End Function

        ''' <summary>
        ''' Copies scalars and each array element into the destination's own arrays, so the two
        ''' results share no array afterwards; the method is copied through its own copycontents.
        ''' Signatures, readtype, exported, serialno, software, servicestatus, model, location and
        ''' usertype are not copied, so the destination keeps its own values for those.
        ''' </summary>
        Public Sub copycontents(ByRef source As classresult, ByRef destination As classresult)
            destination.i = source.i
            destination.saved = source.saved
            destination.reading = source.reading
            destination.numformat = source.numformat
            destination.tubelength = source.tubelength
            Dim ua As Byte
            ' Both temp and misc, as well as eqconsts, need at least six elements here.
            For ua = 0 To 5
                destination.temp(ua) = source.temp(ua)
                destination.misc(ua) = source.misc(ua)
                destination.eqconsts(ua) = source.eqconsts(ua)
            Next
            ' eqconsts has a seventh element that the shared loop above does not reach.
            destination.eqconsts(6) = source.eqconsts(6)
            destination.lastzero = source.lastzero
            destination.lastspan = source.lastspan
            destination.batch = source.batch
            destination.user = source.user
            destination.datenum = source.datenum
            destination.time = source.time
            destination.vdate = source.vdate
            destination.equation = source.equation
            destination.limitcount = source.limitcount
            destination.limlo = source.limlo
            destination.limhi = source.limhi
            destination.secreading = source.secreading
            destination.secnumformat = source.secnumformat
            destination.od = source.od
            destination.stabstatus = source.stabstatus
            source.method.copycontents(destination.method)
        End Sub

        ''' <summary>
        ''' Builds either the column list or the value list for one row; the two modes must stay in
        ''' the same order and count, because savetodatabase passes both to Add_To_Table and
        ''' loadfromdatabase uses the column list to select the fields that fromstring then parses.
        ''' fulldata swaps the four short method columns for the full method column set plus the
        ''' three signatures.
        ''' </summary>
        Public Function output(ByVal outputmode As optics.classresult.outputmodes, ByVal fulldata As Boolean, Optional ByVal includeindex As Boolean = True) As String
            'Note this is limited to field width of method.name available in squeeg_120 to older datbases
            Dim resultstr As String = ""
            Dim resultstrforsstatement As String
            If outputmode = classresult.outputmodes.columnsonly Then
                If includeindex Then resultstr = "i,"
                ' user is bracketed because it is a reserved word in SQL and would otherwise not
                ' parse as a column name.
                resultstr &= "reading,numformat,temps,miscs,batch,[user],time,date,secreading,secnumformat,serialno,software,lastzero,lastspan,servicestatus,eqconsts,od,stabstat,exported,model,location,datetime,usertype,"
                If fulldata Then
                    resultstrforsstatement = Me.method.output(classmethods.classmethod.outputmodes.columnsonly, True, False)
                    ' Each method column gets a method_ prefix so that it cannot clash with a
                    ' result column of the same name, e.g. tubelength becomes method_tubelength.
                    Dim columnlist() As String = resultstrforsstatement.Split(","c)
                    Dim ua As Byte
                    For ua = 0 To columnlist.Length - 1
                        columnlist(ua) = "method_" & columnlist(ua)
                    Next
                    resultstrforsstatement = String.Join(",", columnlist)
                    resultstr &= resultstrforsstatement & ","

                    ' The name passed in is the prefix for that signature's columns, so the three
                    ' signatures produce distinct column names.
                    resultstr &= Me.signaturesubmitter.output(classresult.outputmodes.columnsonly, "submitter") & "," 'signature
                    resultstr &= Me.signaturereviewer.output(classresult.outputmodes.columnsonly, "reviewer") & "," 'signature
                    resultstr &= Me.signatureapprover.output(classresult.outputmodes.columnsonly, "approver") 'signature

                Else
                    ' No trailing comma here; this matches the four values at the end of the
                    ' dataonly branch.
                    resultstr &= "method_name,method_scale,method_tc,method_tubelength"
                End If
            ElseIf outputmode = classresult.outputmodes.dataonly Then
                If includeindex Then resultstr = Me.i.ToString & ","
                resultstr &= Me.reading.ToString & ","
                resultstr &= Me.numformat.ToString & ","
                ' The five temperatures go into one quoted text column, e.g. 20.5, 21, 0, 0, 0
                ' becomes '20.5,21,0,0,0,' with a trailing comma inside the quotes.
                resultstrforsstatement = "'"
                Dim ua As Byte
                For ua = 0 To 4
                    resultstrforsstatement &= Me.temp(ua).ToString & ","
                Next
                resultstr &= resultstrforsstatement & "',"
                resultstrforsstatement = "'"
                For ua = 0 To 4
                    resultstrforsstatement &= Me.misc(ua).ToString & ","
                Next
                resultstr &= resultstrforsstatement & "',"
                ' Free-text fields pass through SQL.FormatString before quoting; time and vdate
                ' are quoted as they stand.
                resultstr &= "'" & SQL.FormatString(Me.batch) & "',"
                resultstr &= "'" & SQL.FormatString(Me.user) & "',"
                resultstr &= "'" & Me.time & "',"
                resultstr &= "'" & Me.vdate & "',"
                resultstr &= Me.secreading.ToString & ","
                resultstr &= Me.secnumformat.ToString & ","
                resultstr &= "'" & SQL.FormatString(Me.serialno) & "',"
                resultstr &= "'" & SQL.FormatString(Me.software) & "',"
                resultstr &= "'" & SQL.FormatString(Me.lastzero) & "',"
                resultstr &= "'" & SQL.FormatString(Me.lastspan) & "',"
                resultstr &= "'" & SQL.FormatString(Me.servicestatus) & "',"
                resultstrforsstatement = "'"
                ' All seven equation constants are packed into one quoted column, unlike temp and
                ' misc, which store five each.
                For ua = 0 To 6
                    resultstrforsstatement &= Me.eqconsts(ua).ToString & ","
                Next
                resultstr &= resultstrforsstatement & "',"
                resultstr &= Me.od.ToString & ","
                resultstr &= "'" & SQL.FormatString(Me.stabstatus) & "',"
                resultstr &= Me.exported.ToString & ","
                resultstr &= "'" & SQL.FormatString(model.ToString) & "',"
                resultstr &= "'" & SQL.FormatString(location.ToString) & "',"
                ' datenum is written through SQL.FormatDateAsString, so the stored text follows
                ' that helper's date layout and not config's display format.
                resultstr &= "'" & SQL.FormatDateAsString(datenum).ToString & "',"
                resultstr &= "'" & SQL.FormatString(usertype) & "',"
                If fulldata Then
                    ' The full value list ends after the approver signature with no trailing
                    ' comma, matching the column list.
                    resultstr &= Me.method.output(classmethods.classmethod.outputmodes.dataonly, True, False) & ","
                    resultstr &= Me.signaturesubmitter.output(classresult.outputmodes.dataonly, "") & "," 'signature
                    resultstr &= Me.signaturereviewer.output(classresult.outputmodes.dataonly, "") & "," 'signature
                    resultstr &= Me.signatureapprover.output(classresult.outputmodes.dataonly, "") 'signature
                Else
                    resultstr &= "'" & SQL.FormatString(Me.method.name) & "',"
                    resultstr &= "'" & SQL.FormatString(Me.method.scale) & "',"
                    resultstr &= "'" & SQL.FormatString(Me.method.tc) & "',"
                    resultstr &= "'" & SQL.FormatString(CStr(Me.method.tubelength)) & "'"
                End If
            End If
            Return resultstr
        End Function

        ''' <summary>
        ''' Writes one value per CRLF-terminated line in a fixed order, so any reader depends on the
        ''' line positions. Reading, tube length and misc use six-digit exponent form and
        ''' temperatures one decimal.
        ''' </summary>
        Public Function outputresulttoserial() As String
            'Outputs all current result data into serial form for contributing .
            Dim resultstr As String = ""
            Dim ua As Byte
            resultstr = Me.reading.ToString("E6") & vbCrLf
            resultstr &= Me.numformat.ToString & vbCrLf
            resultstr &= Me.od.ToString("0.0") & vbCrLf
            resultstr &= Me.tubelength.ToString("E6") & vbCrLf
            resultstr &= Me.stabstatus & vbCrLf
            For ua = 0 To 5
                resultstr &= Me.eqconsts(ua).ToString("0.0") & vbCrLf
            Next
            ' A literal 0 takes the place of eqconsts(6), keeping seven constant lines.
            resultstr &= "0" & vbCrLf
            For ua = 0 To 4
                resultstr &= Me.temp(ua).ToString("0.0") & vbCrLf
            Next
            For ua = 0 To 4
                resultstr &= Me.misc(ua).ToString("E6") & vbCrLf
            Next
            resultstr &= Me.batch & vbCrLf
            resultstr &= Me.user & vbCrLf
            resultstr &= Me.time & vbCrLf
            resultstr &= Me.vdate & vbCrLf
            resultstr &= Me.method.name & vbCrLf
            resultstr &= Me.method.scaleid & vbCrLf
            resultstr &= Me.method.tcid & vbCrLf
            resultstr &= Me.limitcount.ToString & vbCrLf
            resultstr &= Me.limlo.ToString & vbCrLf
            resultstr &= Me.limhi.ToString & vbCrLf
            Return resultstr
        End Function

        ''' <summary>
        ''' Opens the results database, finds the highest stored index and inserts the full row with
        ''' the next one. exported is reset to 0 and the instrument model and location are stamped
        ''' before the column and value lists are built. On success the saved flag of the
        ''' module-level result is set. The database is closed on both paths.
        ''' </summary>
        Public Function savetodatabase() As Boolean
            Dim lastrecord As String = ""
            Dim success As Boolean
            success = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")
            If success Then success = SQL.Get_Text_Generic("max(i)", "results", "", lastrecord)
            If success Then
                ' An empty max(i) means an empty table, so numbering starts at 0; a maximum of 41
                ' gives 42.
                If Not lastrecord = "" Then
                    Me.i = CLng(lastrecord) + 1
                Else
                    Me.i = 0
                End If
                Me.exported = 0
                Me.model = instrument.model
                Me.location = config.glp.instrlocation
                success = SQL.Add_To_Table("results", Me.output(classresult.outputmodes.columnsonly, True), Me.output(classresult.outputmodes.dataonly, True))
            End If
            If success Then result.saved = enumsaved.readingsaved
            SQL.DB_Open(False, "", "")
            Return success
        End Function


        ''' <summary>
        ''' Deletes every results row that matches the filter, one row per pass, walking the index
        ''' upward for oldest-first and downward otherwise. The rows are counted first and the loop
        ''' runs that many times, showing progress, then writes a syslog entry. Under CFR protection
        ''' only rows already marked exported match. The filter's exported setting is restored
        ''' before returning, and False means a delete or the log entry failed.
        ''' </summary>
        Public Function clearfiltered(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean
            'filteroptions needs to be output as result readings can otherwise be output without method data

            Dim success As Boolean = True
            Dim doserror As Boolean = False
            Dim wherestr As String = ""
            Dim selectedtext As String = ""
            Dim selecteddate As Long = 0
            Dim ua As Long
            Dim outputindex As Integer = 0

            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions

            Dim exportedmem As classconfig.classlogoptions.classfilteroptions.binaryoption = filteroptions.exported
            ' Forces the exported-only filter under CFR; the caller's value was saved just above
            ' and is put back at the end.
            If users.protectionlevel = classusers.protectionlevels.cfr Then filteroptions.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes

            ' With nothing matching, no progress is shown and the function returns True.
            ua = optics.result.count(filteroptions, False)
            If ua > 0 Then

                picprogress.Visible = True

                drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(130), "")

                SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")

                ' first index of item to be output
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    selecteddate = -1
                Else
                    ' The cursor starts outside every possible index so that the first query finds
                    ' the extreme matching row.
                    selecteddate = Long.MaxValue
                End If

                Dim ub As Integer = 0
                While (ub < ua) And Not doserror
                    drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(418), CStr(ub + 1) & lang.names(88) & ua.ToString)
                    ' The filter is wrapped in parentheses so that the appended index test binds
                    ' to the whole filter even if it contains or.
                    wherestr = optics.result.wheretext(filteroptions)
                    If Not wherestr = "" Then
                        wherestr = "(" & wherestr & ") and "
                    End If
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        wherestr &= "(i >= " & selecteddate.ToString & ")"
                        ' The cursor only moves by 1 per pass, but each found row is deleted, so
                        ' the next query still finds the next matching row. With matching rows 5
                        ' and 9, the first pass searches i >= -1 and deletes 5, and the second
                        ' searches i >= 0 and now finds 9.
                        SQL.Get_Text_Generic("min(i)", "results", wherestr, selectedtext)
                    Else
                        wherestr &= "(i <= " & selecteddate.ToString & ")"
                        SQL.Get_Text_Generic("max(i)", "results", wherestr, selectedtext)
                    End If
                    ' Convert.ToInt32 throws OverflowException for indexes outside the Integer
                    ' range.
                    outputindex = Convert.ToInt32(selectedtext)
                    ' keepopen True leaves the database open for the next pass. After the first
                    ' failed delete, the remaining passes still query but skip deleting.
                    If success Then success = optics.result.clearindividual(outputindex, True)

                    ub += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        selecteddate += 1
                    Else
                        selecteddate -= 1
                    End If
                End While
                SQL.DB_Open(False, "", "")

                Try
                    ' A failure to write the log is caught and folded into doserror, so it
                    ' surfaces through the same error dialog.
                    syslog.add(classsyslog.types.exportedlogcleared, "Exported items cleared from result log.")
                Catch ex As Exception
                    doserror = True
                End Try

                SQL.DB_Open(False, "", "")

                If doserror Or Not (success) Then

                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 9, False, False, False, False, False, False, False)
                    success = False

                End If

                picprogress.Visible = False
            End If
            ' filteroptions is a shared reference, so the caller's object is restored here even
            ' when nothing was deleted.
            filteroptions.exported = exportedmem
            clearfiltered = success
        End Function

        ''' <summary>
        ''' Deletes the row whose index equals i; with keepopen False it also closes the database.
        ''' </summary>
        Public Function clearindividual(ByVal i As Integer, Optional ByVal keepopen As Boolean = True) As Boolean
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")
            clearindividual = SQL.Delete("results", "i=" & i.ToString)
            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Removes every row of the results table, then closes the database.
        ''' </summary>
        Public Function clearall() As Boolean
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")
            SQL.Delete_All("results")
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Selects exactly the columns that output lists for this fulldata setting, so the
        ''' tab-separated fields come back in the order fromstring expects. Limits are recomputed
        ''' only for full data, because the full method, including its limits, is loaded only then.
        ''' </summary>
        Public Function loadfromdatabase(ByVal i As Long, ByVal fulldata As Boolean, Optional ByVal keepopen As Boolean = False) As Boolean
            Dim success As Boolean = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")
            Dim inputstr As String = ""
            If success Then success = SQL.Get_Text_Generic(Me.output(classresult.outputmodes.columnsonly, fulldata), "results", "i=" & i.ToString, inputstr)
            If success Then 'get body data and copy accross to current item
                Dim data() As String = inputstr.Split(ControlChars.Tab)
                Me.fromstring(data, fulldata)
                If fulldata Then Me.calclimits()
            End If
            If Not keepopen Then SQL.DB_Open(False, "", "")
            Return success
        End Function
        ''' <summary>
        ''' Clears both limit bytes, then compares the chosen value of each method limit, rounded to
        ''' its resolution, against its bounds and sets bit n of limlo or limhi for limit n. The
        ''' span method is not checked and gets a limit count of 0. For example, a reading of 12.346
        ''' with two decimals rounds to 12.35; against a lower bound of 12.4 this sets limlo bit 0.
        ''' </summary>
        Public Sub calclimits() 'check all valid limites against reading and output level to check (for display opt)
            Me.limlo = 0
            Me.limhi = 0
            If Not Me.method.name = "span" Then
                Me.limitcount = Me.method.limits.items.Count
                Dim resolution As Integer
                Dim value As Single
                Dim ua As Integer
                For ua = 0 To Me.limitcount - 1
                    Select Case Me.method.limits.items(ua).parameter
                        Case classmethods.classmethod.classlimits.parameters.reading
                            value = Me.reading
                            ' Bits 4 to 7 of numformat hold the rounding digits, e.g. &H23 gives
                            ' 2.
                            resolution = (Me.numformat And &HF0) >> 4
                        Case classmethods.classmethod.classlimits.parameters.temp
                            value = Me.temp(0)
                            resolution = 1
                        Case classmethods.classmethod.classlimits.parameters.od
                            value = Me.od
                            resolution = 1
                    End Select
                    ' NaN and infinite values are not rounded; every comparison with NaN is false,
                    ' so NaN sets neither bit.
                    If Not Double.IsNaN(value) And Not Double.IsInfinity(value) Then value = Math.Round(value, resolution)
                    If value < Me.method.limits.items(ua).lower Then
                        ' Only eight limits fit in the byte; a ninth makes 1 << 8 = 256 and
                        ' Convert.ToByte throws OverflowException.
                        Me.limlo = Convert.ToByte(Me.limlo Or 1 << ua)
                    ElseIf value > Me.method.limits.items(ua).upper Then
                        Me.limhi = Convert.ToByte(Me.limhi Or 1 << ua)
                    End If
                Next
            Else
                Me.limitcount = 0
            End If
        End Sub

        ''' <summary>
        ''' Closes the connection left open by calls made with keepopen True.
        ''' </summary>
        Public Sub closedatabase()
            SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' Counts the rows by their index column, opening the database if needed and closing it
        ''' unless keepopen is True.
        ''' </summary>
        Public Function noofsavedresults(Optional ByVal keepopen As Boolean = False) As Long
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DB_PASSWORD")
            noofsavedresults = SQL.Count("results", "i", "")
            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Fills the first eight display columns, so the array passed in needs at least eight
        ''' elements. In single-method mode column 7 shows the scale and time-constant ids, with
        ''' apostrophes shown as degree signs; otherwise it shows the method name.
        ''' </summary>
        Public Sub tostringarray(ByRef stringarray() As String)
            stringarray(0) = Me.vdate
            stringarray(1) = Me.time
            stringarray(2) = Me.batch
            stringarray(3) = Me.user
            stringarray(4) = globals.formatreading(Me.reading, Me.numformat)
            stringarray(5) = temp(0).ToString("0.0")
            stringarray(6) = od.ToString("0.0")
            If globals.methods.usemethods = 0 Then
                stringarray(7) = Me.method.scaleid.Replace("'", "°") & " " & Me.method.tcid
            Else
                stringarray(7) = Me.method.name
            End If
        End Sub

        ''' <summary>
        ''' Post-increment: returns x as it was and advances the caller's variable, e.g. x = 3
        ''' returns 3 and leaves x at 4.
        ''' </summary>
        Public Function xplusone(ByRef x As Integer) As Integer
            xplusone = x
            x += 1
        End Function
    End Class

    ''' <summary>
    ''' Zeroes the sensor and stores the new phase offset, then stamps the zero date, details and
    ''' user on calib.current. It writes a zero entry to syslog and saves the calibration. The
    ''' offset is the negated average phase plus an optical-density correction, e.g. a phase of 0.2
    ''' with a correction of 0.05 gives -0.15.
    ''' </summary>
    Public Sub zeropol(Optional ByVal autozero As Boolean = False)
        ' Static keeps this value across calls, so only the first zero of the run does the
        ' low-level zero; later zeros collect and do the high-level zero.
        Static firstrun As Boolean = True
        Dim user As String = ""
        If firstrun Then
            polsensor.pol.lowlevelzero()
            polsensor.pol.phaseavg = 0
            firstrun = False
        Else
            polsensor.pol.collect()
            polsensor.pol.highlevelzero()
        End If
        ' Tests the offset left by the previous zero, before it is recomputed below; a magnitude
        ' above 1 triggers a fresh low-level zero.
        If Abs(phaseavgzerooff) > 1 Then 'this tests for unusual reading
            polsensor.pol.lowlevelzero()
            polsensor.pol.phaseavg = 0
        End If
        phaseavgzerooff = -polsensor.pol.phaseavg + odphasecorrection(polsensor.pol.absod)
        polsensor.pol.od = 0

        Dim localtime As Date = Now
        ' Date in the configured first date format, followed by 24-hour time.
        optics.calib.current.lastzerodate = localtime.ToString(globals.config.datetime.dateformatstring(0)) & " " & localtime.ToString("HH:mm")
        If globals.config.glp.batch = 0 Then
            calib.current.lastzerodetails = "-"
        Else
            calib.current.lastzerodetails = result.batch
        End If

        ' In this logging mode the user comes from the result: "-" falls back to the first member,
        ' and under CFR the name is mapped to a member through findactualname, with index 0 or
        ' below also falling back to the first member.
        If globals.config.glp.loguser = 3 Then
            If result.user = "-" Then
                user = users.member(0).name
            Else
                user = result.user
            End If
            If globals.users.protectionlevel = classusers.protectionlevels.cfr Then
                Dim actualindex As Integer = users.findactualname(result.user)
                If actualindex > 0 Then
                    user = globals.users.member(users.findactualname(result.user)).name
                Else
                    user = globals.users.member(0).name
                End If
            End If
        Else
            ' In other logging modes the logged-in user is recorded.
            user = users.loggedinuser.name
        End If

        If autozero Then
            syslog.add(classsyslog.types.zero, user, "Auto zero")
        Else
            syslog.add(classsyslog.types.zero, user, "Zero (" & calib.current.lastzerodetails & ")")
        End If

        optics.calib.current.lastzeroby = user
        optics.calib.save()
    End Sub

    ''' <summary>
    ''' Copies resolution and tube length into method item 1 and selects it, then prompts with the
    ''' current span target until the user accepts, quits or enters a new value. After optional
    ''' batch entry it raises the read response, backs up the calibration, collects a fresh reading
    ''' and calls executespan. It then stores the target, recomputes the reading and sends the
    ''' calibration to the sensor. The read response and the selected method are restored at the
    ''' end.
    ''' </summary>
    Public Sub directcalibration(ByVal mode As Integer)

        Dim spanvalue As Double
        ' Saved so that the method selection and read response can be restored after the span.
        Dim storedmethod As Integer = globals.methods.selected
        Dim numresponse As Integer = globals.config.read.response
        Dim quit As Boolean = False

        If globals.methods.usemethods = 0 Then 'using single method mode
            globals.methods.items(1).resol = globals.methods.items(0).resol
            globals.methods.items(1).tubelength = globals.methods.items(0).tubelength
        Else
            globals.methods.items(1).resol = globals.methods.selectedmethod.resol
            globals.methods.items(1).tubelength = globals.methods.selectedmethod.tubelength
        End If
        globals.methods.selected = 1 'use first in list for entering span value
        Dim exitdiag As Boolean
        Dim lpdialog As Integer
        Dim dresult As DialogResult
        Dim spantitle As String = globals.lang.names(7)
        ' spanaim is held in base units and shown multiplied by the scale's consts(1); with
        ' consts(1) = 2, a target of 10 shows as 20, and an entry of 20 is stored back as 10
        ' further below.
        globals.numin.value = calib.current.spanaim * globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).consts(1)

        Dim tstring1 As String
        Dim resd As Double
        Do
            ' Prepare message
            globals.numin.dform = calcnumformat(globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).dform, globals.methods.selectedmethod.resol)
            tstring1 = globals.numin.value.ToString(globals.dformToStringFormat(globals.numin.dform))
            tstring1 = LTrim(tstring1)
            Dim tstring As New System.Text.StringBuilder
            tstring.AppendFormat(globals.lang.dialogs(43), tstring1, scales.items(scales.findindex(globals.methods.selectedmethod.scale, True)).id & " " & tcs.items(tcs.findindex(globals.methods.selectedmethod.tc, True)).id)
            tstring1 = tstring.ToString
            ' Breaks the message before its first "("; InStr is 1-based, hence the -1. A message
            ' with no "(" makes InStr return 0, and Substring then throws.
            tstring1 = tstring1.Substring(0, InStr(tstring1, "(") - 1) & vbCrLf & tstring1.Substring(InStr(tstring1, "(") - 1)
            tstring1 = tstring1.Replace("'", "°")


            ' Choice 1 quits, choice 4 edits the value, and any other choice accepts the value
            ' shown.
            lpdialog = globals.msgpopup.showdialog(spantitle, tstring1, globals.lang.keyrefsmuli(New Integer() {1, 0, 27, 16}), 2, False, False, False, False, False, False, False)
            resd = calib.current.spanaim
            If lpdialog = 1 Then
                exitdiag = True
                quit = True
            ElseIf lpdialog = 4 Then
                'string modification copied from lang 6 msgpopup with same option
                '[SENSITIVITY] ([SCALE] [TC]) and change dp/format for new method
                tstring1 = globals.lang.names(102) & " "
                tstring1 = tstring1 + globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).id
                tstring1 = tstring1 & "  " & globals.lang.names(90) & " "
                tstring1 = tstring1 + globals.tcs.items(globals.tcs.findindex(globals.methods.selectedmethod.tc, True)).id
                globals.numin.dform = calcnumformat(globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).dform, globals.methods.selectedmethod.resol)
                globals.numin.title = spantitle
                globals.numin.caption = globals.lang.dialogs(12)
                globals.numin.note = tstring1
                Try
                    globals.numin.minst = classnumin.states.negative
                    globals.numin.maxst = classnumin.states.negativeexp
                    ' Entry is limited to -1040 through 1040; an exception shows an error and the
                    ' prompt loop continues.
                    globals.numin.showdialoglimitedrange(-1040, 1040, False, False) 'false for manual resol set since the resolution is supplied
                    If globals.numin.action = classnumin.actionresults.entered Then
                        spanvalue = globals.numin.value
                    End If
                Catch ex As Exception
                    globals.msgpopup.showdialog(globals.lang.dialogs(9), "Calibration error - Check scale.", ",,," + globals.lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                    globals.numin.action = classnumin.actionresults.quit
                End Try
                globals.numin.note = ""
            Else
                exitdiag = True
            End If
        Loop Until exitdiag
        If Not quit Then
            ' The value is taken from numin whichever way the loop ended, so it is the last
            ' entered or the initial value.
            spanvalue = globals.numin.value


            If config.glp.batch > 0 Then
                ' Cancelling batch entry abandons the span before any calibration data changes.
                quit = Not getBatchData(result.batch, globals.lang.names(7), False)
            End If

            If Not quit Then

                ' sort out method here for updated span settings
                If globals.methods.usemethods Then globals.methods.selected = 1

                ' set read response always 1s for taking span reading
                If globals.config.read.response < 2 Then
                    ' Only raised when below 2; the saved value is put back once the span finishes
                    ' or is cancelled.
                    globals.config.read.response = 2
                    globals.updatereadresponse()
                End If

                ' Backup Calibration data before modification
                calib.backup()

                ' note for CFR compliance need to make sure of an updated reading first of all wee need immediate readings so will need to set up reading feedback
                ' to do this will need to take into account all time constant updates etc; i.e imediate readings on the menu reading screen depending upon time constant selected
                If globals.users.protectionlevel = classusers.protectionlevels.cfr Then
                    ' Clears the sensor timers, unpauses it, then polls every 50 ms until it flags
                    ' a new update; there is no timeout, so this blocks until an update arrives.
                    polsensor.pol.clearbuffertimers()
                    polsensor.pol.updated = False
                    polsensor.pol.pause = False
                    While Not polsensor.pol.updated 'wait for update
                        Thread.Sleep(50)
                    End While
                End If

                polsensor.pol.collect()

                ' When the polarimeter buffer is not yet filled, a wait dialog runs, and only an
                ' OK from it proceeds with the span.
                If polsensor.pol.polbufstatus < polsensor.polbufstatusitems.notempty Then
                    dresult = MenuCalibSpanWait.ShowDialog
                Else
                    dresult = Windows.Forms.DialogResult.OK
                End If

                If dresult = Windows.Forms.DialogResult.OK Then 'span done
                    ' executespan must run first: it sets the span constant that the calcpol call
                    ' below uses.
                    optics.executespan(spanvalue)

                    ' Converts the entered value back to base units with the selected method's
                    ' scale constant before saving.
                    calib.current.spanaim = CDbl(spanvalue) / globals.scales.items(globals.scales.findindex(globals.methods.items(globals.methods.selected).scale, True)).consts(1)
                    calib.save()

                    optics.calcpol(True, True, resultreadtypes.span)
                    polsensor.sendpolcalib()
                    result.saved = enumsaved.readingspanned

                    msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(13), globals.lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 5, False, False, False, False, False, False, False) 'Instrument spanned ok
                Else
                    ' A cancelled wait leaves the calibration as it was, apart from the backup
                    ' already taken.
                    tstring1 = ""
                End If
                If numresponse <> globals.config.read.response Then
                    globals.config.read.response = numresponse
                    globals.updatereadresponse()
                End If
            End If

        End If
        ' The method selection is restored on every path, including quits.
        globals.methods.selected = storedmethod
    End Sub

    ''' <summary>
    ''' Resets the span constant to 1 so that calcpol yields the uncorrected reading, records LED
    ''' voltage and temperature, then sets the constant to target times method multiplier over that
    ''' reading. A target of 10 with multiplier 1 and a reading of 9.8 gives about 1.0204; a zero
    ''' reading gives an infinite constant, since Double division does not throw. It also stamps
    ''' date, user and details and logs the span.
    ''' </summary>
    Public Sub executespan(ByVal spanaim As Double)
        Dim msgline1 As String = ""
        Dim msgline2 As String = ""
        Dim tempstr As String
        calib.current.spanconst = 1#
        polsensor.pol.collect()
        calib.current.vledsp = polsensor.pol.cvled
        instrument.wavecorrspantemp = polsensor.pol.temps(1)
        optics.calcpol(True, True, resultreadtypes.span)
        calib.current.spanconst = (spanaim * methods.items(methods.selected).multi) / result.reading
        calib.current.lastspanday = Now
        calib.current.lastspandate = calib.current.lastspanday.ToString(globals.config.datetime.dateformatstring(0)) & " " & calib.current.lastspanday.ToString("HH:mm")
        ' The span is credited to the logged-in member, unlike zeropol, which may take the user
        ' from the result.
        calib.current.lastspanby = users.member(users.loggedin).name
        msgline1 = spanaim.ToString(dformToStringFormat(calcnumformat(globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).dform, globals.methods.selectedmethod.resol)))
        msgline1 = LTrim(msgline1)
        ' Built as value, temperature, OD, then "(scale tc" with the batch optionally appended;
        ' the closing parenthesis is added when stored, and the syslog entry adds the phase to
        ' three decimals.
        msgline2 = msgline1 & " " & result.temp(0).ToString("0.0") & " " & result.od.ToString("0.0") & "  (" & globals.scales.items(globals.scales.findindex(methods.items(globals.methods.selected).scale, True)).id & " " & globals.tcs.items(globals.tcs.findindex(methods.items(globals.methods.selected).tc, True)).id
        If globals.config.glp.batch > 0 Then msgline2 &= " " & result.batch
        calib.current.lastspandetails = msgline2 & ")"
        globals.syslog.add(classsyslog.types.spancomplete, "Span " & msgline2 & "," & workings.phase.ToString("0.000") & ")")
    End Sub

End Module
