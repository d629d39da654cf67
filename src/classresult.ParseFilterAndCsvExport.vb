' Rebuilds a result object from a stored record, checks limit flags, builds SQL filter text,
' counts stored results and writes CSV rows, including a bulk export of saved results to a single
' USB disk. fromstring fills the object's fields from a string array in a fixed field order, with
' the full method and three signatures read only when fulldata is set. wheretext produces the
' condition that count passes to the database, and outputcsv produces header and data lines chosen
' by a bit mask. exporttousb writes one header line, then one data line for each record loaded
' from the results database into the shared result object. limitfailed and the limits column of
' outputcsv both test the limlo and limhi bit masks, whose bit positions follow the order of
' method.limits.items.
Imports System.IO
Imports ADP400.classmethods

Partial Public Module optics

    Partial Public Class classresult
        ''' <summary>
        ''' Fills this result from stringarray, where every field comes from
        ''' stringarray(xplusone(q)) with q starting at 0. The order of the reads below is the field
        ''' order the record must hold, so adding, removing or reordering a read shifts every later
        ''' field. When fulldata is False only four method fields are read, into the method object
        ''' already held.
        ''' </summary>
        Public Sub fromstring(ByRef stringarray() As String, ByVal fulldata As Boolean)

            Dim stringarrayx() As String
            Dim q As Integer
            q = 0
            i = Convert.ToInt64(stringarray(xplusone(q)))
            Try
                ' A reading that cannot be converted is stored as 999999 rather than stopping the
                ' parse.
                reading = Convert.ToSingle(stringarray(xplusone(q)))
            Catch err As Exception
                reading = 999999
            End Try
            numformat = Convert.ToInt16(stringarray(xplusone(q)))
            ' The five temperatures arrive as one comma-separated field. Unlike misc, a value that
            ' fails to convert is not caught here, so the exception leaves fromstring.
            stringarrayx = stringarray(xplusone(q)).Split(",")
            For w = 0 To 4
                temp(w) = Convert.ToSingle(stringarrayx(w))
            Next
            ' Five misc values also share one comma-separated field. Each one that fails to
            ' convert becomes 999999 on its own, so the other values are kept.
            stringarrayx = stringarray(xplusone(q)).Split(",")
            For w = 0 To 4
                Try
                    misc(w) = Convert.ToSingle(stringarrayx(w))
                Catch err As Exception
                    misc(w) = 999999
                End Try
            Next
            batch = stringarray(xplusone(q))
            user = stringarray(xplusone(q))
            time = stringarray(xplusone(q))
            vdate = stringarray(xplusone(q))
            secreading = Convert.ToSingle(stringarray(xplusone(q)))
            secnumformat = Convert.ToInt16(stringarray(xplusone(q)))
            serialno = stringarray(xplusone(q))
            software = stringarray(xplusone(q))
            lastzero = stringarray(xplusone(q))
            lastspan = stringarray(xplusone(q))
            servicestatus = stringarray(xplusone(q))
            ' Seven comma-separated constants, where any that fail to convert become 999999. Fewer
            ' than seven entries makes the index access throw, and the catch turns that into
            ' 999999 as well.
            stringarrayx = stringarray(xplusone(q)).Split(",")
            For w = 0 To 6
                Try
                    eqconsts(w) = Convert.ToSingle(stringarrayx(w))
                Catch err As Exception
                    eqconsts(w) = 999999
                End Try
            Next
            od = Convert.ToSingle(stringarray(xplusone(q)))
            stabstatus = stringarray(xplusone(q))
            exported = Convert.ToByte(stringarray(xplusone(q)))
            model = stringarray(xplusone(q))
            location = stringarray(xplusone(q))
            ' DateTime.Parse uses the current culture, so the stored text must match that
            ' culture's date format.
            datenum = DateTime.Parse(stringarray(xplusone(q)))
            usertype = stringarray(xplusone(q))
            ' The full layout creates a new method object. The short layout in the Else branch
            ' overwrites only name, scale, tc and tubelength on the existing method.
            If fulldata Then
                method = New classmethod
                method.name = stringarray(xplusone(q))
                method.active = stringarray(xplusone(q))
                method.scale = stringarray(xplusone(q))
                method.tc = stringarray(xplusone(q))
                method.settemp = stringarray(xplusone(q))
                method.resol = stringarray(xplusone(q))
                method.stability.mode = stringarray(xplusone(q))
                method.stability.parameter = stringarray(xplusone(q))
                method.stability.value = stringarray(xplusone(q))
                method.stability.noof = stringarray(xplusone(q))
                method.limits.items.Clear()
                ' The limits field must look like "0;p,lo,hi,p,lo,hi,p,lo,hi": a "0" before the
                ' semicolon, then three triples. Any other prefix shows a message and ends the
                ' application.
                stringarrayx = stringarray(xplusone(q)).Split(";")
                If stringarrayx(0) = "0" Then
                    stringarrayx = stringarrayx(1).Split(",")
                    method.limits.items.Clear()
                    ' Triple w sits at offsets w*3 to w*3+2. For example "0;2,10,20,..." gives a
                    ' first item with parameter 2, lower 10 and upper 20. Items whose parameter is
                    ' parameteroff or higher are dropped, so the list can hold fewer than three
                    ' items.
                    For w = 0 To 2
                        Dim classlimititem As classmethod.classlimits.classlimititem
                        classlimititem = New classmethod.classlimits.classlimititem
                        classlimititem.parameter = CByte(stringarrayx(w * 3 + 0))
                        classlimititem.lower = CSng(stringarrayx(w * 3 + 1))
                        classlimititem.upper = CSng(stringarrayx(w * 3 + 2))
                        If classlimititem.parameter < classmethod.classlimits.parameters.parameteroff Then
                            method.limits.items.Add(classlimititem)
                        End If
                    Next
                Else
                    MsgBox("Config file not supported.")
                    Application.Exit()
                End If
                ' Only four method constants are read here, against seven for the result's own
                ' eqconsts. A value that fails to convert is not caught.
                stringarrayx = stringarray(xplusone(q)).Split(",")
                For w = 0 To 3
                    method.eqconsts(w) = CSng(stringarrayx(w))
                Next
                method.secmode = CByte(stringarray(xplusone(q)))
                method.secscale = stringarray(xplusone(q))
                method.sectc = stringarray(xplusone(q))
                method.secresol = stringarray(xplusone(q))
                method.tubelength = CSng(stringarray(xplusone(q)))
                method.range = stringarray(xplusone(q))
                method.multi = stringarray(xplusone(q))
                ' Three signatures follow in the order submitter, reviewer, approver, five fields
                ' each. The matching signature object of this result is filled in place.
                For w = 0 To 2
                    Dim signature As classsignature
                    signature = Nothing
                    Select Case w
                        Case 0
                            signature = Me.signaturesubmitter
                        Case 1
                            signature = Me.signaturereviewer
                        Case 2
                            signature = Me.signatureapprover
                    End Select
                    signature.name = stringarray(xplusone(q))
                    signature.type = stringarray(xplusone(q))
                    ' A result code that does not convert falls back to notsigned, and an
                    ' unreadable date falls back to Date.FromOADate(0), so a damaged signature
                    ' does not stop the load.
                    Try
                        signature.result = CByte(stringarray(xplusone(q)))
                    Catch ex As Exception
                        signature.result = classsignature.signresult.notsigned
                    End Try
                    signature.comment = stringarray(xplusone(q))
                    Try
                        signature.datetime = stringarray(xplusone(q))
                    Catch ex As Exception
                        signature.datetime = Date.FromOADate(0)
                    End Try
                Next
                ' Both resolutions are capped at instrument.maxresol. Methods named "zero" or
                ' "span" are always raised to the maximum.
                If method.resol > instrument.maxresol Then method.resol = instrument.maxresol
                If method.secresol > instrument.maxresol Then method.secresol = instrument.maxresol
                If method.name = "zero" Or method.name = "span" Then method.resol = instrument.maxresol
            Else
                method.name = stringarray(xplusone(q))
                method.scale = stringarray(xplusone(q))
                method.tc = stringarray(xplusone(q))
                method.tubelength = Convert.ToSingle(stringarray(xplusone(q)))
            End If
        End Sub
        ''' <summary>
        ''' Returns True when any limit item for the given parameter has its flag set in limlo or
        ''' limhi. Item k of method.limits.items owns bit k of each mask. For example, a match at
        ''' list position 2 tests mask value 4 (1 &lt;&lt; 2). With no matching item, or an empty
        ''' list, the result is False.
        ''' </summary>
        Public Function limitfailed(ByVal parameter As classmethod.classlimits.parameters) As Boolean
            Dim q As Byte
            Dim resultx As Boolean
            resultx = False
            For q = 1 To method.limits.items.Count
                If method.limits.items(q - 1).parameter = parameter Then
                    If (limlo And (1 << (q - 1))) <> 0 Or (limhi And (1 << (q - 1))) <> 0 Then
                        resultx = True
                    End If
                End If
            Next
            Return resultx
        End Function
        ''' <summary>
        ''' Exports _noofsavedresults stored results to results.csv in a new folder on the USB disk.
        ''' The folder is named by instrument serial number and the current time, so repeated
        ''' exports do not overwrite each other. Exactly one USB disk must be present; zero disks or
        ''' more than one only show a dialog and return False. Any file error stops the export,
        ''' shows an error dialog and returns False.
        ''' </summary>
        Public Function exporttousb(ByRef picprogress As PictureBox, ByVal filterdate As String, ByVal _noofsavedresults As Long, ByRef picboxIcon As PictureBox) As Boolean
            Dim path As String
            Dim resultx As Boolean
            Dim firsterror As Boolean
            Dim line As String
            Dim startindex As Integer
            Dim efile As StreamWriter
            Dim dir As DirectoryInfo
            Dim q As Integer
            path = ""
            resultx = False
            firsterror = False
            efile = Nothing
            startindex = 0
            picprogress.Visible = True
            drawprogress(picprogress, picboxIcon, lang.names(130), "")
            If usbdisk.noofusbdisks(True) = 1 Then
                If usbdisk.singleusbdiskname(path) Then
                    ' The timestamp folder name follows the format yyMMdd_HHmmss, which makes each
                    ' export folder unique to the second.
                    dir = New DirectoryInfo(path & "\" & instrument.serialno & "\" & "Exported Results\" & Now.ToString("yyMMdd_HHmmss"))
                    If Not dir.Exists Then
                        Try
                            dir.Create()
                        Catch ex As Exception
                            resultx = False
                        End Try
                    End If
                    Try
                        efile = New StreamWriter(dir.FullName & "\" & "results.csv")
                    Catch ex As Exception
                        firsterror = True
                    End Try
                    If Not firsterror Then
                        ' With a filter date, the export starts at the lowest i stored for that
                        ' date. Without one, startindex stays 0. The date text has its single
                        ' quotes doubled before it is put into the condition.
                        If filterdate <> "" Then
                            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<results-db-password>")
                            startindex = SQL.Min("results", "i", "date='" & filterdate.Replace("'", "''") & "'")
                        End If
                        ' The header passes Integer.MaxValue so that every column bit is set. The
                        ' data lines below use the same mask, so their columns line up with the
                        ' header.
                        line = "index," & result.outputcsv(True, Integer.MaxValue, True)
                        Try
                            efile.WriteLine(line)
                        Catch ex As Exception
                            firsterror = True
                        End Try
                    End If
                    q = 0
                    ' Reads consecutive index values starting at startindex, one per saved result,
                    ' through the shared result object rather than Me. The loop stops at the first
                    ' failed write.
                    Do While q < _noofsavedresults And Not firsterror
                        drawprogress(picprogress, picboxIcon, lang.names(231) & (q + 1).ToString & lang.names(88) & _noofsavedresults.ToString, "")
                        result.loadfromdatabase(startindex, True, False)
                        line = startindex.ToString & "," & result.outputcsv(False, Integer.MaxValue, True)
                        Try
                            efile.WriteLine(line)
                        Catch ex As Exception
                            firsterror = True
                        End Try
                        startindex += 1
                        q += 1
                    Loop
                    Try
                        efile.Close()
                        ' The log entry is written only if Close succeeds. A failed close sets
                        ' firsterror and produces the error dialog.
                        syslog.add(classsyslog.types.info, "Saved results exported to USB (" & dir.FullName & ")")
                    Catch ex As Exception
                        firsterror = True
                    End Try
                    SQL.DB_Open(False, "", "")
                    resultx = True
                Else
                    firsterror = False
                End If
            ElseIf usbdisk.noofusbdisks(True) = 0 Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
            End If
            If firsterror Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False, False, False)
                resultx = False
            End If
            picprogress.Visible = False
            Return resultx
        End Function

        ''' <summary>
        ''' Builds a SQL WHERE condition, without the keyword, from the filter options. Each active
        ''' filter adds one parenthesised term, joined by " AND ". No options, or all options at
        ''' their defaults, give an empty string. Text values have single quotes doubled before they
        ''' are embedded.
        ''' </summary>
        Public Function wheretext(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As String
            Dim resultx As String
            Dim filterp As Boolean
            Dim filterst As Boolean
            Dim filterend As Boolean
            resultx = ""
            filterp = True
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            filterend = False : filterst = False
            ' A date counts as set only when it is not Nothing and falls in year 1900 or later, so
            ' default or very early dates apply no filter.
            If filteroptions.startdate <> Nothing Then
                If filteroptions.startdate >= New DateTime(1900, 1, 1) Then
                    filterst = True
                End If
            End If
            If filteroptions.enddate <> Nothing Then
                If filteroptions.enddate >= New DateTime(1900, 1, 1) Then
                    filterend = True
                End If
            End If
            If filterst And filterend Then
                ' The end bound uses the day after enddate with a strict less-than, so records
                ' anywhere on the end date are included. The start bound is a strict greater-than
                ' against the start date's midnight.
                resultx &= "(datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "' AND datetime<'" & filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
            ElseIf filterst Then
                resultx &= "(datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "')"
            ElseIf filterend Then
                resultx &= "(datetime<'" & filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
            End If
            If filteroptions.user <> Nothing Then
                If filteroptions.user <> "" Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    ' user is bracketed because it is a reserved word in the SQL dialect used.
                    resultx &= "([user]='" & filteroptions.user.Replace("'", "''") & "')"
                End If
            End If
            If filteroptions.batch <> Nothing Then
                If filteroptions.batch <> "" Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(batch='" & filteroptions.batch.Replace("'", "''") & "')"
                End If
            End If
            ' The stored exported flag is the option value minus one. An option of 1 matches
            ' exported=0 and 2 matches exported=1. Values of 0 or below add no term.
            If filteroptions.exported <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.exported > 0 Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(exported=" & (filteroptions.exported - 1) & ")"
                End If
            End If
            If filteroptions.comment <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(comment<>'')"
                ElseIf filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(comment='')"
                End If
            End If
            If filteroptions.method <> Nothing Then
                If filteroptions.method <> "" Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(method_name='" & filteroptions.method.Replace("'", "''") & "')"
                End If
            End If
            ' For each signature role, "yes" matches a result above 0 and "no" matches exactly 0,
            ' which treats 0 as unsigned.
            If filteroptions.signedapprover <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(approverresult>0)"
                ElseIf filteroptions.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(approverresult=0)"
                End If
            End If
            If filteroptions.signedreviewer <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(reviewerresult>0)"
                ElseIf filteroptions.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(reviewerresult=0)"
                End If
            End If
            If filteroptions.signedsubmitter <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(submitterresult>0)"
                ElseIf filteroptions.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If resultx <> "" Then
                        resultx &= " AND "
                    End If
                    resultx &= "(submitterresult=0)"
                End If
            End If
            Return resultx
        End Function
        ''' <summary>
        ''' Counts rows in the results table matching wheretext. If the results database is not the
        ''' one currently open, or the connection is not open, the current connection is closed and
        ''' the results database is opened. Unless leaveopen is set, the connection is closed
        ''' afterwards, including when it was already open on entry.
        ''' </summary>
        Public Function count(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing, Optional ByVal leaveopen As Boolean = False) As Long
            If Not (SQL.SQL_Database_Filename = "\SDMemory\ADP400\Databases\results.sdf" And SQL.SQL_Connection.State = ConnectionState.Open) Then
                SQL.DB_Open(False, "", "")
                SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<results-db-password>")
            End If
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            Dim resultx As Long
            resultx = SQL.Count("results", "i", wheretext(filteroptions))
            If Not leaveopen Then
                SQL.DB_Open(False, "", "")
            End If
            Return resultx
        End Function
        ''' <summary>
        ''' Formats the reading with this result's own numformat, the same text used for the reading
        ''' column of outputcsv.
        ''' </summary>
        Public Function formattedreading() As String
            Return globals.formatreading(reading, numformat)
        End Function
        ''' <summary>
        ''' Builds one CSV line, either column names or this result's values, from the bits set in
        ''' outputfields. Values 1 and 512 select nothing. For example, outputfields 8196 (4 + 8192)
        ''' gives the header "serialno,reading". Header and data lines must use the same mask to
        ''' line up. Values are written without quoting, so text containing commas shifts later
        ''' columns.
        ''' </summary>
        Public Function outputcsv(ByVal header As Boolean, ByVal outputfields As Integer, Optional ByVal forcetrace As Boolean = False) As String
            Dim line As String
            line = ""
            If outputfields And 4 Then
                If header Then
                    line &= "serialno,"
                Else
                    line &= serialno & ","
                End If
            End If
            If outputfields And 2 Then
                If header Then
                    line &= "model,"
                Else
                    line &= model & ","
                End If
            End If
            If outputfields And 8 Then
                If header Then
                    line &= "location,"
                Else
                    line &= location & ","
                End If
            End If
            If outputfields And 16 Then
                If header Then
                    line &= "software,"
                Else
                    line &= software & ","
                End If
            End If
            If outputfields And 32 Then
                If header Then
                    line &= "lastzero,"
                Else
                    line &= lastzero & ","
                End If
            End If
            If outputfields And 64 Then
                If header Then
                    line &= "lastspan,"
                Else
                    line &= lastspan & ","
                End If
            End If
            If outputfields And 128 Then
                If header Then
                    line &= "date,"
                Else
                    line &= vdate & ","
                End If
            End If
            If outputfields And 256 Then
                If header Then
                    line &= "time,"
                Else
                    line &= time & ","
                End If
            End If
            ' The header for the batch column is the configured sample ID caption, lower-cased
            ' with trailing colons removed, rather than a fixed name.
            If outputfields And 1024 Then
                If header Then
                    line &= config.glp.sampleidcaption.TrimEnd(":").ToLower & ","
                Else
                    line &= batch & ","
                End If
            End If
            If outputfields And 2048 Then
                If header Then
                    line &= "user,"
                Else
                    line &= user & ","
                End If
            End If
            If outputfields And 4096 Then
                If header Then
                    line &= "usertype,"
                Else
                    line &= usertype & ","
                End If
            End If
            If outputfields And 8192 Then
                If header Then
                    line &= "reading,"
                Else
                    line &= globals.formatreading(reading, numformat) & ","
                End If
            End If
            If outputfields And 16384 Then
                If header Then
                    line &= "polstab,"
                Else
                    line &= stabstatus & ","
                End If
            End If
            If outputfields And 32768 Then
                If header Then
                    line &= "temp,"
                Else
                    line &= temp(0).ToString("0.0") & ","
                End If
            End If
            If outputfields And 65536 Then
                If header Then
                    line &= "od,"
                Else
                    line &= od.ToString("0.0") & ","
                End If
            End If
            ' The method column appears in both header and data only when methods.usemethods is
            ' set, keeping the column count equal. Degree signs in the scale become apostrophes.
            If outputfields And 131072 Then
                If header Then
                    If methods.usemethods Then
                        line &= "method,"
                    End If
                    line &= "scale,tc,"
                Else
                    If methods.usemethods Then
                        line &= method.name & ","
                    End If
                    line &= method.scale.Replace("°", "'") & "," & method.tc & ","
                End If
            End If
            ' "pass" means limit items exist and both limlo and limhi are 0, "fail" means at least
            ' one flag bit is set, and "none" means there are no limit items.
            If outputfields And 262144 Then
                If header Then
                    line &= "limits,"
                Else
                    If method.limits.items.Count > 0 Then
                        If limlo + limhi = 0 Then
                            line &= "pass,"
                        Else
                            line &= "fail,"
                        End If
                    Else
                        line &= "none,"
                    End If
                End If
            End If
            ' Each signature block gives its own column names, with submit, review or approve as
            ' the prefix text, so the three blocks can be told apart in the header.
            If outputfields And 524288 Then
                If header Then
                    line &= signaturesubmitter.output(outputmodes.columnsonlycsv, "submit") & ","
                Else
                    line &= signaturesubmitter.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If
            If outputfields And 1048576 Then
                If header Then
                    line &= signaturereviewer.output(outputmodes.columnsonlycsv, "review") & ","
                Else
                    line &= signaturereviewer.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If
            If outputfields And 2097152 Then
                If header Then
                    line &= signatureapprover.output(outputmodes.columnsonlycsv, "approve") & ","
                Else
                    line &= signatureapprover.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If
            ' Every field adds a trailing comma, so the final one is removed. A mask that selects
            ' nothing returns an empty string.
            If line <> "" Then
                line = line.Substring(0, line.Length - 1)
            End If
            Return line
        End Function
    End Class

End Module
