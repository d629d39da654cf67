''' <summary>
''' Holds the list of measurement methods and four settings (usemethods, selected, hidenom,
''' selectmeth) that decide which method is in use, and keeps both in step with the methods table
''' and the config rows of the config database. Each nested classmethod bundles a scale, temperature
''' compensation, stability, limits and equation constants, and can write itself as column names, a
''' value row or column=value pairs for the table helpers. loadfromdatabase fills items and then
''' reads the settings; add, edit and remove change the database row and the list together, and
''' initialise wipes the table and recreates two presets. Most members work on the instance
''' referenced as methods rather than on Me, so they assume that instance is the one being edited.
''' </summary>
Public Class classmethods

    ''' <summary>
    ''' Tested as a Boolean in initselectedmethod and validateselectedmethod, so any nonzero value
    ''' counts as enabled there.
    ''' </summary>
    Public usemethods As Byte 'value of 1 = methods enabled, 0 = disabled
    ''' <summary>
    ''' When hidenom is nonzero, indices 0 and 1 are treated as the two presets that initialise
    ''' creates, and the user-facing helpers skip them.
    ''' </summary>
    Public items As New List(Of classmethod)
    ''' <summary>
    ''' List index of the method in use, not the user-facing number; loadfromdatabase and remove
    ''' move it back inside the list when it would point past the end or at the wrong item.
    ''' </summary>
    Public selected As Byte
    ''' <summary>
    ''' Nonzero makes numbering, counting and the first-available search start at index 2, and makes
    ''' add move the selection off indices 0 and 1.
    ''' </summary>
    Public hidenom As Byte
    Public selectmeth As Byte

    ''' <summary>
    ''' Also sizes the row dimension of the buffer loadfromdatabase reads into, giving rows 0 to
    ''' 200.
    ''' </summary>
    Public Const MAXMETHODS As Byte = 200 'don't change - used in configurecfr code since that form isn't regenerated with changes

    Public Const METHODITEM_NORMAL As Byte = 0
    Public Const METHODITEM_SPAN As Byte = 1
    ''' <summary>
    ''' One stored method; its fields map to the methods table columns in the order output gives in
    ''' columnsonly mode, and loadfromdatabase reads columns 0 to 19 by that position.
    ''' </summary>
    Public Class classmethod
        ''' <summary>
        ''' Table key; add sets it to the table maximum plus one, and save and edit find the row by
        ''' it.
        ''' </summary>
        Public i As Long
        Public name As String
        ''' <summary>
        ''' The list helpers treat any nonzero value as active, but validateselectedmethod accepts
        ''' only exactly 1.
        ''' </summary>
        Public active As Byte = 1
        ''' <summary>
        ''' Matched by name against scales; when there is no match, returnscale and scaleequation
        ''' fall back to an unknown placeholder and equation 100.
        ''' </summary>
        Public scale As String
        Public tc As String
        Public settemp As Single
        Public stability As New classstability
        Public limits As New classlimits
        ''' <summary>
        ''' Slots 0 to 6 exist, but output, loadfromdatabase and the outer copycontents handle only
        ''' 0 to 5, while the inner copycontents and different walk all seven.
        ''' </summary>
        Public eqconsts(6) As Single
        ''' <summary>
        ''' Extra decimal places after the first one; see returndegaformat.
        ''' </summary>
        Public resol As Byte
        Public secmode As secomodes
        Public secscale As String
        Public sectc As String
        Public secresol As Byte
        Public multi As Single
        Public tubelength As Single
        ''' <summary>
        ''' Index into the seven range texts in summary; 3 selects the -89 to +89 standard span that
        ''' initialise uses.
        ''' </summary>
        Public range As Integer

        Public Enum secomodes As Byte
            none = 0
            sec = 1
            equal = 2
        End Enum
        Public Enum secondarymodes As Byte
            none = secomodes.none
        End Enum

        ''' <summary>
        ''' Stability mode 0 is STABNONE and parameter 0 is STABPARAREAD; fields not set here stay
        ''' zero, so a new method's tubelength of 0 reads as not applicable.
        ''' </summary>
        Public Sub New()
            name = "-"
            scale = "-"
            tc = "-"
            settemp = 20
            stability.mode = 0
            stability.parameter = 0
            resol = 1
            active = 1
        End Sub

        ''' <summary>
        ''' Gives one fixed decimal plus resol more; resol 2 gives "0.000", and resol 0 gives "0.0".
        ''' </summary>
        Public Function returndegaformat() As String

            returndegaformat = "0.0" + New String("0", resol)

        End Function

        ''' <summary>
        ''' On a miss this returns a new classscale named unknown with id "??" instead of Nothing,
        ''' so scaleid and summary can read its fields without a null check.
        ''' </summary>
        Public Function returnscale() As classscales.classscale
            Dim methodscaleindex As Integer

            methodscaleindex = scales.findindex(scale, True)

            If methodscaleindex >= 0 Then
                returnscale = scales.items(methodscaleindex)
            Else
                returnscale = New classscales.classscale
                returnscale.name = "unknown"
                returnscale.id = "??"
            End If

        End Function

        Public Function scaleid() As String
            scaleid = returnscale.id
        End Function

        ''' <summary>
        ''' Same fallback as returnscale, applied to the tcs list: a miss gives a new classtc named
        ''' unknown with id "??".
        ''' </summary>
        Public Function returntc() As classtcs.classtc
            Dim methodtcindex As Integer

            methodtcindex = tcs.findindex(tc, True)

            If methodtcindex >= 0 Then
                returntc = tcs.items(methodtcindex)
            Else
                returntc = New classtcs.classtc
                returntc.name = "unknown"
                returntc.id = "??"
            End If

        End Function

        Public Function tcid() As String
            tcid = returntc.id
        End Function

        ''' <summary>
        ''' Gives the matched scale's equation number, or 100 when the scale name is not found;
        ''' summary adds the multiplier for equations 100 and 1, and the range text only for 100.
        ''' </summary>
        Public Function scaleequation() As Integer

            Dim index As Integer
            index = scales.findindex(scale, True)
            If index >= 0 Then
                scaleequation = scales.items(index).equation
            Else
                scaleequation = 100
            End If

        End Function

        ''' <summary>
        ''' Text is "n/a" or the localised equivalent only when tubelength prints as exactly "0" or
        ''' the method is named span; otherwise the length is rounded to whole millimetres, so 199.6
        ''' gives "200mm" (or "200" without units), and 0.4 gives "0mm".
        ''' </summary>
        Public Function returntubelentext(Optional ByVal inenglish As Boolean = False, Optional ByVal showunits As Boolean = True) As String
            returntubelentext = ""
            If tubelength.ToString = "0" Or name = "span" Then
                If inenglish Then
                    returntubelentext = "n/a"
                Else
                    returntubelentext = lang.values(157)
                End If
            Else
                returntubelentext = tubelength.ToString("0")
                If showunits Then
                    returntubelentext += "mm"
                End If
            End If
        End Function

        ''' <summary>
        ''' Only the first three modes are handled by output; for columnsonlycompact and xml it
        ''' returns an empty string.
        ''' </summary>
        Public Enum outputmodes As Integer 'outputs the database string for the config file
            columnsonly = 0 'withtout column=data, eg name with default initial value
            dataonly = 1 'without column=data, eg 'name'
            columndata = 2 'with column=data, eg name=name
            columnsonlycompact = 3
            xml = 4 'eg 'blah />' or '>blah</blah>' all enclosed in <limit.item>, but doesn't include line feed
        End Enum

        ''' <summary>
        ''' Builds one of three text forms from the same field order: bare column names, a value row
        ''' with string fields quoted, or name=value pairs for an update. Limits are stored as '0;'
        ''' followed by three parameter,lower,upper triples, each ending in a comma. For example, a
        ''' single reading limit 10 to 20 gives '0;0,10,20,99,0,0,99,0,0,'.
        ''' </summary>
        Public Function output(ByVal outputmode As outputmodes, Optional ByVal includename As Boolean = True, Optional ByVal includei As Boolean = True) As String

            Dim s As String
            Dim limitstring As String
            Dim limititemindex As Byte
            Dim limititem As New classlimits.classlimititem
            Dim residlimititem As New classlimits.classlimititem

            s = ""
            limitstring = ""

            ' loadfromdatabase reads columns by position in this order, so a new column must go at
            ' the same place in all three modes and in the loader.
            If outputmode = outputmodes.columnsonly Then   'not implemented for some, as not used (eg not used in editing configuration file)
                If includename Then s = "name,"
                s = s & "active,scale,tc,settemp,resol,stab_mode,stab_parameter,stab_value,stab_noof,limits,eqconsts,"
                s = s & "secmode,secscale,sectc,secresol,tubelength,range,multi"
                If includei Then s = s & ",i"
            ElseIf outputmode = outputmodes.dataonly Then
                'used to create line for config file. ends in no comma
                If includename Then s = "'" & FormatString(name) & "'" & ","
                s = s & active.ToString & ","
                s = s & "'" & FormatString(scale) & "'" & ","
                s = s & "'" & FormatString(tc) & "'" & ","
                s = s & settemp.ToString & ","

                s = s & resol.ToString & ","
                s = s & stability.mode.ToString & ","
                s = s & stability.parameter.ToString & ","
                s = s & stability.value.ToString & ","
                s = s & stability.noof.ToString & ","
                ' The leading "0;" marks the freeform limit format, which is the only format
                ' loadfromdatabase accepts.
                limitstring = "'0;"
                ' Empty slots reuse one spare item reset to notset (99) and zero bounds, so the
                ' text always holds exactly three triples that the loader can split at fixed
                ' positions.
                For limititemindex = 0 To 2 'only 3 possible limits
                    If limititemindex < limits.items.Count Then
                        limititem = limits.items(limititemindex)
                    Else
                        limititem = residlimititem
                        limititem.parameter = classlimits.parameters.notset
                        limititem.upper = 0
                        limititem.lower = 0
                    End If
                    limitstring = limitstring & CByte(limititem.parameter).ToString & ","
                    limitstring = limitstring & limititem.lower.ToString & ","
                    limitstring = limitstring & limititem.upper.ToString & ","
                Next limititemindex
                s = s & limitstring & "'" & ","
                limitstring = "'"
                ' Each constant is followed by a comma, so six zeros are stored as 0,0,0,0,0,0,
                ' and splitting that gives a seventh empty part that the loader never reads.
                For limititemindex = 0 To 5 'only 6 possible limits
                    limitstring = limitstring & eqconsts(limititemindex).ToString & ","
                Next limititemindex
                s = s & limitstring & "'" & ","
                s = s & CByte(secmode).ToString & ","
                s = s & "'" & FormatString(secscale) & "'" & ","
                s = s & "'" & FormatString(sectc) & "'" & ","

                s = s & secresol.ToString & ","
                s = s & tubelength.ToString & ","
                s = s & range.ToString & ","
                s = s & multi.ToString

                ' i comes last, matching the trailing ",i" that columnsonly adds under the same
                ' flag.
                If includei Then s = s & "," & i.ToString
            ElseIf outputmode = outputmodes.columndata Then
                'used for sql updates or additions. ends with no comma
                If includename Then s = "name='" & FormatString(name) & "'" & ","
                s = s & "active=" & active.ToString & ","
                s = s & "scale='" & FormatString(scale) & "'" & ","
                s = s & "tc='" & FormatString(tc) & "'" & ","
                s = s & "settemp=" & settemp.ToString & ","

                s = s & "resol=" & resol.ToString & ","
                s = s & "stab_mode=" & stability.mode.ToString & ","
                s = s & "stab_parameter=" & stability.parameter.ToString & ","
                s = s & "stab_value=" & stability.value.ToString & ","
                s = s & "stab_noof=" & stability.noof.ToString & ","

                limitstring = "limits='0;"
                ' Same padding as the dataonly branch, so an update writes the same three-triple
                ' layout that an insert writes.
                For limititemindex = 0 To 2 'only 3 possible limits, but possibly less in collection
                    If limititemindex < limits.items.Count Then
                        limititem = limits.items(limititemindex)
                    Else
                        limititem = residlimititem
                        limititem.parameter = classlimits.parameters.notset
                        limititem.upper = 0
                        limititem.lower = 0
                    End If
                    limitstring = limitstring & CByte(limititem.parameter).ToString & ","
                    limitstring = limitstring & limititem.lower.ToString & ","
                    limitstring = limitstring & limititem.upper.ToString & ","
                Next limititemindex
                s = s & limitstring & "'" & ","
                limitstring = "eqconsts='"
                For limititemindex = 0 To 5 'only 6 possible limits
                    limitstring = limitstring & eqconsts(limititemindex).ToString & ","
                Next limititemindex
                s = s & limitstring & "'" & ","

                s = s & "secmode=" & CByte(secmode).ToString & ","
                s = s & "secscale='" & FormatString(secscale) & "'" & ","
                s = s & "sectc='" & FormatString(sectc) & "'" & ","

                s = s & "secresol=" & secresol.ToString & ","
                s = s & "tubelength=" & tubelength.ToString & ","
                s = s & "range=" & range.ToString & ","
                s = s & "multi=" & multi.ToString & ","
                ' In this mode i is written whatever includei is, and multi is followed by a comma
                ' because i always comes after it.
                s = s & "i=" & i.ToString
            End If

            output = s

        End Function

        ''' <summary>
        ''' Copies every field into dest, including i. Limit items are rebuilt as new objects, so
        ''' later changes to dest's limits do not reach this method's list. Stability is copied
        ''' field by field into dest's existing stability object.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classmethod)
            Dim limiti As Integer
            Dim item As New classlimits.classlimititem

            dest.name = name
            dest.active = active
            dest.resol = resol
            dest.scale = scale
            dest.tc = tc
            dest.secmode = secmode
            dest.secresol = secresol
            dest.secscale = secscale
            dest.sectc = sectc
            dest.settemp = settemp
            ' Both arrays are declared with upper bound 6, so using dest's bound covers this array
            ' too.
            For limiti = 0 To UBound(dest.eqconsts) 'jic
                dest.eqconsts(limiti) = eqconsts(limiti)
            Next limiti
            ' Clearing first stops repeated copies into the same dest from piling up limit items.
            dest.limits.items.Clear()
            For limiti = 0 To limits.items.Count - 1
                item = New classlimits.classlimititem
                item.lower = limits.items(limiti).lower
                item.upper = limits.items(limiti).upper
                item.parameter = limits.items(limiti).parameter
                dest.limits.items.Add(item)
            Next limiti
            dest.stability.mode = stability.mode
            dest.stability.noof = stability.noof
            dest.stability.parameter = stability.parameter
            dest.stability.value = stability.value
            dest.i = i
            dest.tubelength = tubelength
            dest.range = range
            dest.multi = multi

        End Sub

        ''' <summary>
        ''' Sets the flag on any mismatch and keeps checking rather than returning early.
        ''' checkbasiconly narrows the test to active, resol, scale and tc, plus tubelength, range
        ''' and multi, which are compared in every case. Limits are compared slot by slot, so the
        ''' same limits in a different order count as different.
        ''' </summary>
        Public Function different(ByRef comparedto As classmethod, Optional ByVal checkbasiconly As Boolean = False, Optional ByVal compareactive As Boolean = True) As Boolean

            Dim limiti As Integer
            different = False
            If compareactive Then
                ' Passing compareactive False lets two methods that differ only in being active
                ' compare as equal.
                If comparedto.active <> active Then different = True  'the active flag is not included in the comparison for adding is standard profiles test
            End If
            If comparedto.resol <> resol Then different = True
            If comparedto.scale <> scale Then different = True
            If comparedto.tc <> tc Then different = True

            If Not checkbasiconly Then
                If comparedto.name <> name Then different = True
                If comparedto.secmode <> secmode Then different = True
                If comparedto.secresol <> secresol Then different = True
                If comparedto.secscale <> secscale Then different = True
                If comparedto.sectc <> sectc Then different = True
                If comparedto.settemp <> settemp Then different = True

                For limiti = 0 To UBound(comparedto.eqconsts) 'jic
                    If comparedto.eqconsts(limiti) <> eqconsts(limiti) Then different = True
                Next limiti

                ' Items are only compared pair by pair when the counts match, which keeps the loop
                ' from indexing past the shorter list.
                If comparedto.limits.items.Count <> limits.items.Count Then
                    different = True
                Else
                    For limiti = 0 To limits.items.Count - 1
                        If comparedto.limits.items(limiti).lower <> limits.items(limiti).lower Then different = True
                        If comparedto.limits.items(limiti).upper <> limits.items(limiti).upper Then different = True
                        If comparedto.limits.items(limiti).parameter <> limits.items(limiti).parameter Then different = True
                    Next limiti
                End If
                If comparedto.stability.mode <> stability.mode Then different = True
                If comparedto.stability.noof <> stability.noof Then different = True
                If comparedto.stability.parameter <> stability.parameter Then different = True
                If comparedto.stability.value <> stability.value Then different = True
                If comparedto.i <> i Then different = True
            End If

            ' Lengths are compared after rounding to whole millimetres, so 199.8 and 200.2 both
            ' give "200" and count as equal.
            If comparedto.tubelength.ToString("0") <> tubelength.ToString("0") Then different = True
            If comparedto.range <> range Then different = True
            If comparedto.multi <> multi Then different = True

        End Function

        ''' <summary>
        ''' Updates the table row whose i matches, using every columndata field. It closes the
        ''' database unless keepdbopen is set, so a caller saving several methods can leave it open
        ''' in between. It returns True without checking what Edit_Table reports.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            Edit_Table("methods", Me.output(outputmodes.columndata), "i=" & Me.i.ToString)
            If Not keepdbopen Then DB_Open(False, "", "")
            Return True
        End Function

        Public Class classstability

            Public mode As Byte
            Public parameter As Byte  'reading, temp, chl
            Public value As Single
            Public noof As Byte

            ''' <summary>
            ''' time and average map to STABDELAY and STABSMART; there is no member for STABNONE.
            ''' </summary>
            Public Enum stabilitymodes As Byte
                time = STABDELAY
                average = STABSMART
            End Enum
            Public Const STABNONE As Byte = 0
            Public Const STABDELAY As Byte = 1
            Public Const STABSMART As Byte = 2

            Public Const STABPARAREAD As Byte = 0
            Public Const STABPARATEMP As Byte = 1
            Public Const STABPARAQUAL As Byte = 2
            Public Const STABPARARI As Byte = 3


            Public Sub copy(ByVal source As classstability)
                mode = source.mode
                parameter = source.parameter
                value = source.value
                noof = source.noof
            End Sub

            ''' <summary>
            ''' Uses mode 0 to 2 as an index into three lang.values entries; a Byte cannot be
            ''' negative, so only the upper bound needs checking, and any mode above 2 falls back to
            ''' the entry for 0.
            ''' </summary>
            Public Function modeString() As String
                Dim stabmdestrings() As String
                stabmdestrings = New String() {lang.values(41), lang.values(42), lang.values(44)}
                If mode <= UBound(stabmdestrings) Then
                    modeString = stabmdestrings(mode)
                Else
                    modeString = stabmdestrings(0)
                End If
            End Function

            ''' <summary>
            ''' English counterpart of modeString, with the same fall back to "none" for modes above
            ''' 2.
            ''' </summary>
            Public Function modeStringEnglish() As String
                Dim stabmdestrings() As String
                stabmdestrings = New String() {"none", "delay", "smart"}
                If mode <= UBound(stabmdestrings) Then
                    modeStringEnglish = stabmdestrings(mode)
                Else
                    modeStringEnglish = stabmdestrings(0)
                End If
            End Function

        End Class

        Public Class classlimits

            Public items As New List(Of classlimititem)
            Public Class classlimititem
                ''' <summary>
                ''' In stored text, 99 (notset) marks an empty slot; loadfromdatabase drops such
                ''' slots, so loaded lists hold only reading, temp or od limits.
                ''' </summary>
                Public parameter As parameters
                Public lower As Single
                Public upper As Single
            End Class

            Public Enum parameters As Byte
                reading = 0
                temp = 1
                od = 2
                notset = 99
                parameteroff = notset
            End Enum

        End Class

        ''' <summary>
        ''' Builds a comma-separated line: name, scale id, tc id, the set temperature only when
        ''' instrument.usepeltier is set, the stability label, "none" or "set" for limits, then
        ''' multiplier and range depending on the scale equation. For example, equation 100 with
        ''' multi 1 and range 3 ends "1,-89 to +89 (std)". For equation 1 the multiplier is followed
        ''' by a comma with no range after it.
        ''' </summary>
        Public Function summary(Optional ByVal includename As Boolean = True) As String

            Dim rangetexts() As String
            Dim s As String
            Dim equation As Integer
            Dim stabtexts() As String

            stabtexts = New String() {"none", "delay", "smart"}
            rangetexts = New String() {"-359 to -181", "-269 to -91", "-179 to -1", "-89 to +89 (std)", "+1 to +179", "+91 to +269", "+181 to +359"}
            s = ""
            If includename Then s = name & ","
            s = s & scaleid() & ","
            s = s & tcid() & ","
            If instrument.usepeltier Then s = s & settemp.ToString("0.0") & ","
            ' mode is used directly as an index, so it must be 0 to 2 here.
            s = s & stabtexts(stability.mode) & ","
            If limits.items.Count = 0 Then
                s = s & "none,"
            Else
                s = s & "set,"
            End If

            equation = scaleequation()
            If equation = 100 Or equation = 1 Then
                s = s & multi.ToString & ","
            End If

            If equation = 100 Then
                ' range is used directly as an index and must be 0 to 6.
                s = s & rangetexts(range)
            End If

            If users.protectionlevel = classusers.protectionlevels.cfr Then
                ' active is a Byte used as a Boolean here, so any nonzero value prints as active.
                If active Then s = s & ",active" Else s = s & ",inactive"
            End If

            summary = s

        End Function

        ''' <summary>
        ''' Any mode other than 0 or 1 is described as smart; mode 2 with value 0.1 and noof 30
        ''' gives "smart (temperature within 0.1 over 30 seconds)".
        ''' </summary>
        Public Function stabilitysummary() As String

            stabilitysummary = ""
            If stability.mode = classstability.STABNONE Then
                stabilitysummary = "none"
            ElseIf stability.mode = classstability.STABDELAY Then
                stabilitysummary = "delay (" & stability.noof.ToString & " seconds)"
            Else
                stabilitysummary = "smart (temperature within " & stability.value.ToString & " over " & stability.noof.ToString & " seconds)"
            End If

        End Function

        ''' <summary>
        ''' Lists each limit as parameter name and bounds, separated by ", ", so reading 0 to 10 and
        ''' temp 15 to 25 gives "reading 0 to 10, temp 15 to 25". The parameter value is used as an
        ''' index into paramstr, which covers 0 to 3 only.
        ''' </summary>
        Public Function limitssummary() As String
            Dim limiti As Integer
            Dim paramstr() As String

            limitssummary = ""
            paramstr = New String() {"reading", "temp", "od", "free"}
            If limits.items.Count = 0 Then
                limitssummary = "none"
            Else
                For limiti = 0 To limits.items.Count - 1
                    limitssummary = limitssummary & paramstr(limits.items(limiti).parameter) & " " & limits.items(limiti).lower.ToString & " to " & limits.items(limiti).upper.ToString
                    If limiti < limits.items.Count - 1 Then limitssummary = limitssummary & ", "
                Next limiti
            End If

        End Function

    End Class

    ''' <summary>
    ''' When selected is out of range, this returns a fresh default method so callers always get an
    ''' object; changes made to that fallback are not kept in items.
    ''' </summary>
    Public Function selectedmethod() As classmethod

        If methods.selected < methods.items.Count Then
            selectedmethod = methods.items(methods.selected)
        Else
            selectedmethod = New classmethod
        End If

    End Function

    ''' <summary>
    ''' A method matches only if it is visible: active nonzero, protection below cfr, or
    ''' ignoreactive set. Unlike the user-number helpers, this returns a list index and does not
    ''' skip indices 0 and 1 under hidenom. It returns -1 when nothing matches.
    ''' </summary>
    Public Function returnmethodindex(ByVal name As String, Optional ByVal ignoreactive As Boolean = False) As Integer
        Dim index As Integer
        returnmethodindex = -1
        For index = 0 To methods.items.Count - 1
            If name = methods.items(index).name And (methods.items(index).active <> 0 Or users.protectionlevel < classusers.protectionlevels.cfr Or ignoreactive) Then
                returnmethodindex = index
                Exit For
            End If
        Next index
    End Function

    ''' <summary>
    ''' Counts visible methods from 1, starting at index 2 when hidenom is set. For example, with
    ''' hidenom set, items normal, span, A (inactive) and B, and cfr protection, A is not counted
    ''' and B gets number 1. A name that is not found also returns 1.
    ''' </summary>
    Public Function returnmethoduserindex(ByVal name As String) As Integer
        'gets the index of the user index (ie the 'no'.) of the method from the method name
        Dim methodindex As Integer
        Dim useri As Integer
        Dim start As Integer
        start = 0
        returnmethoduserindex = 1
        If methods.hidenom Then start = 2
        useri = 1
        For methodindex = start To methods.items.Count - 1
            If methods.items(methodindex).active <> 0 Or users.protectionlevel < classusers.protectionlevels.cfr Then
                If name = methods.items(methodindex).name Then
                    returnmethoduserindex = useri
                    Exit For
                End If
                useri += 1
            End If
        Next methodindex
    End Function

    ''' <summary>
    ''' Reverse lookup that counts visible methods from 0, so a number from returnmethoduserindex
    ''' must be reduced by one before it is passed here. index is a String compared to the Integer
    ''' counter by implicit conversion, and "not found" comes back when no visible method has that
    ''' position.
    ''' </summary>
    Public Function returnmethodname(ByVal index As String) As String
        'gets the name of the method from the user index (ie the 'no'.) of the method 
        Dim methodindex As Integer
        Dim useri As Integer
        Dim start As Integer
        useri = 0
        returnmethodname = "not found"
        start = 0
        If methods.hidenom Then start = 2
        For methodindex = start To methods.items.Count - 1
            If methods.items(methodindex).active <> 0 Or users.protectionlevel < classusers.protectionlevels.cfr Then
                If useri = index Then
                    returnmethodname = methods.items(methodindex).name
                    Exit For
                End If
                useri += 1
            End If
        Next methodindex
    End Function

    ''' <summary>
    ''' Counts methods under the same visibility and hidenom rules as the numbering helpers; under
    ''' cfr protection inactive methods are left out.
    ''' </summary>
    Public Function noofactivemethods() As Integer
        Dim methodindex As Integer
        Dim start As Integer
        start = 0
        noofactivemethods = 0
        If methods.hidenom Then start = 2
        For methodindex = start To methods.items.Count - 1
            If methods.items(methodindex).active <> 0 Or users.protectionlevel < classusers.protectionlevels.cfr Then
                noofactivemethods += 1
            End If
        Next methodindex
    End Function

    ''' <summary>
    ''' Returns a list index, not a user number; it returns 0 when no method is visible, even when
    ''' hidenom would skip index 0.
    ''' </summary>
    Public Function firstavailablemethodindex() As Integer
        Dim methodindex As Integer
        Dim start As Integer
        start = 0
        firstavailablemethodindex = 0
        If methods.hidenom Then start = 2
        For methodindex = start To methods.items.Count - 1
            If methods.items(methodindex).active <> 0 Or users.protectionlevel < classusers.protectionlevels.cfr Then
                firstavailablemethodindex = methodindex
                Exit For
            End If
        Next methodindex
    End Function

    ''' <summary>
    ''' Clears items before reading, so a failed table read leaves the list empty. The column list
    ''' comes from columnsonly with name and i, so atable(c, r) follows that field order from 0
    ''' (name) to 19 (i). The four config settings are then read, selected is clamped, and the
    ''' database is closed. The return value is the success of the last config read (selectmeth),
    ''' not the table read.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean
        Dim atable(,) As String
        Dim numofrecs As Integer
        Dim norecords As Integer
        Dim i As Integer
        Dim success As Boolean
        Dim tempstring As String

        Dim theitem As classmethod
        Dim limititem As classmethod.classlimits.classlimititem
        Dim limitstring As String()
        Dim limitsplit As String()
        Dim j As Integer
        Dim eqconsts() As String

        ' 41 columns by MAXMETHODS + 1 rows are reserved; only columns 0 to 19 are read.
        ReDim atable(40, MAXMETHODS)
        tempstring = ""
        theitem = New classmethod

        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")

        methods.items.Clear()

        success = Get_Table("methods", atable, numofrecs, norecords, "i", theitem.output(classmethod.outputmodes.columnsonly), "")
        If success Then 'not done when downloading standard methods to c-max
            For i = 0 To norecords - 1
                theitem = New classmethod

                theitem.name = atable(0, i)
                theitem.active = CType(atable(1, i), Byte)
                theitem.scale = atable(2, i)
                theitem.tc = atable(3, i)
                theitem.settemp = atable(4, i)
                theitem.resol = CType(atable(5, i), Byte)
                theitem.stability.mode = CType(atable(6, i), Byte)
                theitem.stability.parameter = CType(atable(7, i), Byte)
                theitem.stability.value = CType(atable(8, i), Single)
                theitem.stability.noof = CType(atable(9, i), Byte)

                ' Stored text such as 0;0,10,20,99,0,0,99,0,0, splits on ";" into the format code
                ' and the triples; triple j is read from parts j*3 to j*3+2, so j=1 reads parts 3,
                ' 4 and 5.
                limitstring = atable(10, i).Split(";")
                If limitstring(0) = "0" Then 'only item is 0 - ignore other field values if 1 as will be no non freeform limits so not implmented yet
                    limitsplit = limitstring(1).Split(",")
                    theitem.limits.items.Clear()
                    For j = 0 To 2
                        limititem = New classmethod.classlimits.classlimititem()
                        limititem.parameter = CType(limitsplit(j * 3 + 0), classmethod.classlimits.parameters)
                        limititem.lower = limitsplit(j * 3 + 1)
                        limititem.upper = limitsplit(j * 3 + 2)
                        ' Slots marked notset (99) are dropped, so padding written by output never
                        ' becomes a real limit.
                        If limititem.parameter < 99 Then theitem.limits.items.Add(limititem)
                    Next j
                Else
                    ' Any format code other than 0 ends the application instead of loading the
                    ' method.
                    MsgBox("Config file not supported.")
                    Application.Exit()
                End If

                ' Only parts 0 to 5 are read; the extra empty part from the trailing comma is
                ' ignored.
                eqconsts = atable(11, i).Split(",")
                For j = 0 To 5
                    theitem.eqconsts(j) = (eqconsts(j))
                Next j
                theitem.secmode = CType(atable(12, i), classmethod.secomodes)
                theitem.secscale = atable(13, i)
                theitem.sectc = atable(14, i)
                theitem.secresol = atable(15, i)
                theitem.tubelength = atable(16, i)
                theitem.range = atable(17, i)
                theitem.multi = atable(18, i)
                theitem.i = atable(19, i)

                methods.items.Add(theitem)

            Next i
        End If

        ' Each setting is replaced only when its config row is read, so a missing row keeps the
        ' value already in memory.
        success = Get_Text_Generic("value", "config", "lookup='methods_usemethods'", tempstring)
        If success Then
            methods.usemethods = Convert.ToByte(tempstring)
        End If

        success = Get_Text_Generic("value", "config", "lookup='methods_selected'", tempstring)
        If success Then
            methods.selected = Convert.ToByte(tempstring)
        End If

        success = Get_Text_Generic("value", "config", "lookup='methods_hidenom'", tempstring)
        If success Then
            methods.hidenom = Convert.ToByte(tempstring)
        End If

        success = Get_Text_Generic("value", "config", "lookup='methods_selectmeth'", tempstring)
        If success Then
            methods.selectmeth = Convert.ToByte(tempstring)
        End If

        ' Clamps a selection that points past the list: with hidenom set and more than two items
        ' it moves to 2, the first non-preset, and otherwise to 0. For example, 3 items with
        ' selected 5 and hidenom set give 2. The hidenom test here reads this instance's field.
        If methods.selected >= methods.items.Count Then
            If hidenom Then
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If
            Else
                methods.selected = 0
            End If
        End If

        DB_Open(False, "", "")
        Return success
    End Function

    ''' <summary>
    ''' Writes the four settings to their config rows; the results from Set_Text_Generic are not
    ''' checked.
    ''' </summary>
    Public Function savesettingstodatabase() As Boolean
        Dim success As Boolean
        Dim tempint As Integer

        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")

        tempint = Set_Text_Generic("value", "config", "lookup='methods_selectmeth'", methods.selectmeth.ToString)
        tempint = Set_Text_Generic("value", "config", "lookup='methods_usemethods'", methods.usemethods.ToString)
        tempint = Set_Text_Generic("value", "config", "lookup='methods_selected'", methods.selected.ToString)
        tempint = Set_Text_Generic("value", "config", "lookup='methods_hidenom'", methods.hidenom.ToString)

        DB_Open(False, "", "")
        Return success
    End Function

    ''' <summary>
    ''' Linear scan by exact name that ignores active and hidenom; it stops at the first match, so
    ''' with duplicate names the earlier one wins, and it returns -1 when none matches.
    ''' </summary>
    Public Function findindex(ByVal methodname As String) As Integer
        Dim foundit As Boolean

        findindex = 0
        foundit = False
        Do
            If findindex = methods.items.Count Then
                foundit = True
            Else
                If methodname = methods.items(findindex).name Then
                    foundit = True
                Else
                    findindex += 1
                End If
            End If
        Loop Until foundit

        If findindex = methods.items.Count Then
            findindex = -1
        Else
            Return findindex
        End If
    End Function

    ''' <summary>
    ''' Removes the first method with this name from both the list and the table, then keeps the
    ''' selection on a sensible item. If the removed item was selected, the selection is chosen
    ''' again; if it sat before the selection, the index moves down by one, so selected 4 after
    ''' removing index 2 becomes 3. The name must be present, because the index from findindex is
    ''' used directly.
    ''' </summary>
    Public Function remove(ByVal methodname As String) As Boolean

        Dim indexof As Integer
        Dim i As Integer

        indexof = methods.findindex(methodname)
        ' i is read before removal, because the table row is deleted by i after the object has
        ' left the list.
        i = methods.items(indexof).i
        methods.items.Remove(methods.items(indexof))

        'also delete off database
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        Remove_From_Table("methods", "i", i.ToString)
        DB_Open(False, "", "")

        If indexof = methods.selected Then
            initselectedmethod()
        ElseIf indexof < methods.selected Then
            methods.selected -= 1
        End If
        ' Sends the selected method's set temperature to tec, so the temperature follows the
        ' selection after every removal.
        tec.changepeltiersetpoint(methods.items(methods.selected).settemp)

        Return True

    End Function

    ''' <summary>
    ''' Gives the new method i equal to the table maximum plus one, inserts it using the columnsonly
    ''' and dataonly forms that share one column order, and appends it to the list. With hidenom
    ''' set, a selection still on a preset moves to index 2, which exists once a third item is
    ''' appended, and the temperature is updated.
    ''' </summary>
    Public Function add(ByRef newmethod As classmethod) As Boolean

        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        newmethod.i = Max("methods", "i", "") + 1
        Add_To_Table("methods", newmethod.output(classmethod.outputmodes.columnsonly), newmethod.output(classmethod.outputmodes.dataonly))
        DB_Open(False, "", "")

        methods.items.Add(newmethod)
        If methods.hidenom <> 0 And methods.selected < 2 Then
            methods.selected = 2
            tec.changepeltiersetpoint(methods.items(methods.selected).settemp)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes only when a full comparison, including active, finds a change. The row is found by
    ''' the i of the existing list item, and the new values are then copied into that same object,
    ''' so other references to it see the edit. It returns True either way.
    ''' </summary>
    Public Function edit(ByRef newmethod As classmethod, ByVal methodindex As Integer) As Boolean
        'if didn't edit, didn't change anything, items()(methodindex) is unchanged. If did edit, make it equal to the newmethod

        If newmethod.different(methods.items(methodindex), False, True) Then
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            With newmethod
                Edit_Table("methods", newmethod.output(classmethod.outputmodes.columndata), "i=" & methods.items(methodindex).i)
            End With
            DB_Open(False, "", "")
            methods.copycontents(newmethod, methods.items(methodindex))
        End If

        Return True

    End Function

    ''' <summary>
    ''' Limit items are rebuilt, so the two methods never share them; only eqconsts 0 to 5 are
    ''' copied, so slot 6 of destination is left as it was.
    ''' </summary>
    Public Sub copycontents(ByRef source As classmethod, ByRef destination As classmethod) 'used in startup and user interface to ensure copy of data, different to destination.this = source won't do it for inner classes eg stability
        Dim limiti As Integer
        Dim itemdest As New classmethod.classlimits.classlimititem

        destination.i = source.i
        destination.active = source.active
        destination.name = source.name
        destination.scale = source.scale
        destination.tc = source.tc
        destination.settemp = source.settemp
        destination.resol = source.resol
        destination.stability.mode = source.stability.mode
        destination.stability.parameter = source.stability.parameter
        destination.stability.value = source.stability.value
        destination.stability.noof = source.stability.noof
        destination.limits.items.Clear()
        For Each item As classmethod.classlimits.classlimititem In source.limits.items
            itemdest = New classmethod.classlimits.classlimititem
            itemdest.parameter = item.parameter
            itemdest.lower = item.lower
            itemdest.upper = item.upper
            destination.limits.items.Add(itemdest)
        Next
        For limiti = 0 To 5
            destination.eqconsts(limiti) = source.eqconsts(limiti)
        Next limiti
        destination.secmode = source.secmode
        destination.secscale = source.secscale
        destination.sectc = source.sectc
        destination.secresol = source.secresol
        destination.tubelength = source.tubelength
        destination.range = source.range
        destination.multi = source.multi

    End Sub

    ''' <summary>
    ''' With methods disabled, or enabled with hidenom clear, the selection goes to 0; with hidenom
    ''' set it goes to the first visible index from 2, or to 0 if none is visible. items must not be
    ''' empty, because the chosen item's settemp is sent to tec.
    ''' </summary>
    Public Sub initselectedmethod()

        If methods.usemethods Then
            If methods.hidenom = 0 Then
                methods.selected = 0
            Else
                If noofactivemethods() > 0 Then
                    methods.selected = firstavailablemethodindex()
                Else
                    methods.selected = 0
                End If
            End If
        Else
            methods.selected = 0
        End If
        tec.changepeltiersetpoint(methods.items(methods.selected).settemp)

    End Sub

    ''' <summary>
    ''' Deletes every table row and rebuilds two presets through add, so each gets a table row and
    ''' an i from the table maximum (replacing the i set here). normal takes its scale and tc from
    ''' instrument.isADP, and span always uses angular and quartz. The selection, selectmeth and
    ''' usemethods are then reset, hidenom stays 0, and all four are saved.
    ''' </summary>
    Public Sub initialise()
        Dim themethod As classmethod

        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")

        Delete_All("Methods")

        methods.items.Clear()
        ' The presets are not hidden while they are added: add would move the selection to index 2,
        ' which is not there yet.
        methods.hidenom = 0

        themethod = New classmethod()
        themethod.i = 0
        themethod.name = "normal"
        If instrument.isADP() Then
            themethod.scale = "angular (°a)"
            themethod.tc = "none"
        Else
            themethod.scale = "iss (°z)"
            themethod.tc = "sugar"
        End If
        themethod.range = 3
        themethod.tubelength = 200
        themethod.multi = 1
        themethod.settemp = 20
        themethod.resol = 1
        themethod.stability.mode = 0
        themethod.secmode = classmethod.secomodes.none
        themethod.secscale = themethod.scale
        themethod.sectc = themethod.tc
        ' Secondary fields are filled only for normal; span keeps the constructor defaults,
        ' including secmode none.
        themethod.secresol = instrument.maxresol
        methods.add(themethod)


        themethod = New classmethod()

        themethod.i = 1
        themethod.name = "span"
        themethod.scale = "angular (°a)"
        themethod.tc = "quartz"
        themethod.range = 3
        themethod.tubelength = 200
        themethod.multi = 1
        themethod.settemp = 20
        themethod.resol = 1
        themethod.stability.mode = 0
        themethod.stability.parameter = 1
        themethod.stability.value = 0
        themethod.stability.noof = 0
        methods.add(themethod)

        methods.selected = 0
        methods.selectmeth = 0
        methods.usemethods = 0

        methods.savesettingstodatabase()

    End Sub

    ''' <summary>
    ''' With methods disabled, only selection 0 is valid. Enabled with hidenom clear, the selection
    ''' must be in range and its active flag exactly 1. Enabled with hidenom set, if any method is
    ''' visible the selection must be at index 2 or above, in range and active 1; if none is
    ''' visible, only 0 is valid.
    ''' </summary>
    Public Function validateselectedmethod() As Boolean
        If methods.usemethods Then
            If methods.hidenom Then
                If methods.noofactivemethods() > 0 Then
                    ' noofactivemethods counts inactive methods under protection below cfr, but
                    ' the test on the next line still requires active 1, so an inactive selection
                    ' fails here.
                    If methods.selected >= 2 And methods.selected < methods.items.Count Then
                        If methods.items(methods.selected).active = 1 Then Return True
                    End If
                Else
                    If methods.selected = 0 Then Return True
                End If
                Return False
            Else
                If methods.selected >= 0 And methods.selected < methods.items.Count Then
                    If methods.items(methods.selected).active = 1 Then Return True
                End If
                Return False
            End If
        Else
            If methods.selected <> 0 Then Return False
        End If
        Return True
    End Function

End Class
