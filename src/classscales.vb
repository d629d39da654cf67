''' <summary>
''' Holds the instrument's measurement scales in memory and keeps them in step with the scales table
''' of the configuration database. Each add, edit or remove changes both the list and the table, and
''' loadfromdatabase rebuilds the list from the table. The methods reach the list through
''' globals.scales rather than Me, so they all act on that shared instance. Scales can also be
''' imported from a library database, or from .usc text files found on USB or SD storage, and
''' exported to such files. Each classscale's i field is its key in the table, while other code
''' looks scales up by name or id through findindex.
''' </summary>
Public Class classscales
    ''' <summary>
    ''' In-memory scales in load order. Positions in this list are what findindex returns, and each
    ''' entry's i field is its database key, not its position.
    ''' </summary>
    Public items As List(Of classscale)

    Public Sub New()
        items = New List(Of classscale)
    End Sub

    ''' <summary>
    ''' Empties the scales table and the in-memory list, then rebuilds the default scales. It calls
    ''' add for each one, which writes the row and appends it to the list. Inside add, the i set
    ''' from the list count is replaced by the table's largest key plus one.
    ''' </summary>
    Public Sub initialise()
        'will completely wipe out the current default scales and reset to these

        Dim newdefault As classscale

        'set up the default scales
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        SQL.Delete_All("scales")
        ' Cleared through globals.scales so the shared list matches the emptied table before any
        ' defaults are added.
        globals.scales.items.Clear()

        'add in some default scales. angular
        newdefault = New classScale
        newdefault.i = globals.Scales.items.Count()
        newdefault.name = "angular (°a)"
        newdefault.id = "'a"
        newdefault.dform = 35 'decimal places in the upper nibble, 5 less the decimal places in the lower nibble e.g 2 decimal places = (2 x 16) + (5 - 2) = 35
        newdefault.consts(0) = 0
        newdefault.consts(1) = 1
        newdefault.consts(2) = 0
        newdefault.consts(3) = 0
        newdefault.consts(4) = 0
        newdefault.consts(5) = 0
        newdefault.codeno = ""
        ' Equation codes choose the calculation; initialisescale copies method constants only for
        ' codes 102 to 107, so codes 100 and 101 take none there.
        newdefault.equation = 100
        newdefault.offset = 0.00
        newdefault.rangemin = 0.00
        newdefault.rangemax = 100.00
        globals.Scales.add(newdefault)

        'add in ISS
        newdefault = New classScale
        newdefault.i = globals.Scales.items.Count()
        newdefault.name = "iss (°z)"
        newdefault.id = "'z"
        newdefault.dform = 35
        newdefault.consts(0) = 0
        newdefault.consts(1) = 2.888
        newdefault.consts(2) = 0
        newdefault.consts(3) = 0
        newdefault.consts(4) = 0
        newdefault.consts(5) = 0
        ' The ISS constant B depends on wavelength: at 850 it is replaced by 6.234112, and at any
        ' other wavelength it stays 2.888.
        If globals.instrument.wavelength() = 850 Then
            newdefault.consts(1) = (6.234112)
        End If
        newdefault.codeno = ""
        newdefault.equation = 101
        newdefault.offset = 0.00
        newdefault.rangemin = 0.00
        newdefault.rangemax = 100.00
        globals.Scales.add(newdefault)

        'only add purity for ADS
        If globals.instrument.isADS() Then
            'add in iss purity
            newdefault = New classScale
            newdefault.i = globals.Scales.items.Count()
            newdefault.name = "purity"
            newdefault.id = "pu"
            newdefault.dform = 35
            newdefault.consts(0) = 0
            newdefault.consts(1) = 0
            ' Constant B is left at zero, which makes initialisescale copy the method's
            ' eqconsts(3) for equation 104.
            newdefault.consts(2) = 28600
            newdefault.consts(3) = 0
            newdefault.consts(4) = 0
            newdefault.consts(5) = 0
            newdefault.codeno = "none"
            newdefault.equation = 104
            newdefault.offset = 0.00
            newdefault.rangemin = 0.00
            newdefault.rangemax = 100.00
            globals.Scales.add(newdefault)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the shared list from the scales table, one classscale per row, converting each text
    ''' cell to its field's type. Returns True whether or not any rows were read. A cell that does
    ''' not convert makes the conversion raise an exception.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean
        Dim recordcount As New Integer
        Dim sqlstring As String = ""
        Dim i As Integer, j As Integer
        Dim totalrecords As New Integer
        ' Buffer filled by Get_Table as (column, row) text, with 21 columns and up to 201 rows.
        ' The column positions used below are: 0 name, 1 dform, 2 id, 3 to 8 constants A to F, 9
        ' equation, 10 offset, 11 codeno, 12 to 15 ranges, 16 key.
        Dim scalesvals(20, 200) As String
        Dim gotdata As Integer

        ' Clearing first means a read that returns nothing leaves an empty list, not stale
        ' entries.
        globals.scales.items.Clear()

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        gotdata = SQL.Get_Table("scales", scalesvals, recordcount, totalrecords, "i", "*", "")
        ' A non-zero result counts as success, and totalrecords sets how many buffer rows are
        ' read.
        If gotdata Then
            For i = 0 To totalrecords - 1
                Dim newone As New classScale
                newone.name = scalesvals(0, i)
                newone.dform = Convert.ToByte(scalesvals(1, i))
                newone.id = scalesvals(2, i)
                ' Gives each new scale its own constants array with indexes 0 to 6; only 0 to 5
                ' are filled, from columns 3 to 8.
                ReDim newone.consts(6)
                For j = 0 To 5
                    newone.consts(j) = CSng(scalesvals(3 + j, i))
                Next
                newone.equation = CSng(scalesvals(9, i))
                newone.offset = CSng(scalesvals(10, i))
                newone.codeno = scalesvals(11, i)
                newone.rangemin = CSng(scalesvals(12, i))
                newone.rangemax = CSng(scalesvals(13, i))
                newone.rangeminri = CSng(scalesvals(14, i))
                newone.rangemaxri = CSng(scalesvals(15, i))
                ' The stored key is what edit, remove and save use to find this row again.
                newone.i = CLng(scalesvals(16, i))
                globals.Scales.items.Add(newone)
            Next
        End If
        SQL.DB_Open(False, "", "")

        Return True
    End Function

    ''' <summary>
    ''' Copies every stored field from source into destination, one field at a time. The destination
    ''' object and its constants array stay the same, so edit can update a list entry in place
    ''' rather than replace it.
    ''' </summary>
    Public Sub copycontents(ByRef source As classScale, ByRef destination As classScale)
        Dim j As Integer

        destination.name = source.name
        destination.dform = source.dform
        destination.id = source.id
        For j = 0 To 5
            destination.consts(j) = source.consts(j)
        Next
        destination.equation = source.equation
        destination.offset = source.offset
        destination.codeno = source.codeno
        destination.rangemin = source.rangemin
        destination.rangemax = source.rangemax
        destination.rangeminri = source.rangeminri
        destination.rangemaxri = source.rangemaxri
        destination.i = source.i
    End Sub

    ''' <summary>
    ''' Removes the named scale from both the list and the table. The key is read from the list
    ''' entry before that entry is removed, because the row is deleted by that key. Always returns
    ''' True.
    ''' </summary>
    Public Function remove(ByVal scalename As String) As Boolean
        Dim dbindex As Integer, scaleindex As Integer

        scaleindex = globals.scales.findindex(scalename, True)
        dbindex = CInt(globals.Scales.items.Item(scaleindex).i)
        ' Removes by object reference, not by position.
        globals.Scales.items.Remove(globals.scales.items(scaleindex))
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        SQL.Remove_From_Table("scales", "i", dbindex.ToString)
        SQL.DB_Open(False, "", "")
        Return True
    End Function

    ''' <summary>
    ''' Empties the list and the table together and resets nothing else.
    ''' </summary>
    Public Function removeall() As Boolean
        globals.scales.items.Clear()
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        SQL.Delete_All("scales")
        SQL.DB_Open(False, "", "")
        Return True
    End Function

    ''' <summary>
    ''' Gives the scale a fresh key one above the largest key in the table (largest 4 gives 5),
    ''' inserts it as a new row, then appends that same object to the list. Numbers are written with
    ''' the invariant culture so a decimal point is used whatever the regional settings. Text fields
    ''' pass through SQL.FormatString before being quoted.
    ''' </summary>
    Public Function add(ByRef newscale As classScale) As Boolean
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        With newscale
            .i = SQL.Max("scales", "i", "") + 1
            ' The column list and the value list must stay in the same order; dform and i are
            ' whole numbers and are written without a culture.
            SQL.Add_To_Table("scales", "name,codeno,id,const_A,const_B,const_C,const_D,const_E,const_F,offset,equation,dform,rangemin,rangemax,rangeminri,rangemaxri,i", "'" & SQL.FormatString(.name) & "','" & SQL.FormatString(.codeno) & "','" & SQL.FormatString(.id) & "'," & .consts(0).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .consts(1).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .consts(2).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .consts(3).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .consts(4).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .consts(5).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .offset.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .equation.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .dform.ToString & "," & .rangemin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .rangemax.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .rangeminri.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .rangemaxri.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & .i.ToString)
        End With
        SQL.DB_Open(False, "", "")

        ' The list holds the caller's object itself, so later changes to newscale also change the
        ' list entry.
        globals.Scales.items.Add(newscale)
        Return True
    End Function

    ''' <summary>
    ''' Writes newscale over the table row keyed by the list entry at scaleindex. It then renames
    ''' the scale in every method that used the old name as its primary or secondary scale, and only
    ''' after that copies newscale into the list entry. Returns False if opening the database or the
    ''' main update fails, and in that case nothing else changes.
    ''' </summary>
    Public Function edit(ByRef newscale As classScale, ByVal scaleindex As Integer) As Boolean
        Dim ok As Boolean
        Dim i As Integer

        ok = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
        If ok Then
            With newscale
                ' Every column, including the key, is set from newscale, but the WHERE condition
                ' uses the old entry's key; if newscale.i differs, the row takes the new key.
                ok = SQL.Edit_Table("scales", "name='" & SQL.FormatString(.name) & "',codeno='" & SQL.FormatString(.codeno) & "',id='" & SQL.FormatString(.id) & "',const_A=" & .consts(0).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_B=" & .consts(1).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_C=" & .consts(2).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_D=" & .consts(3).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_E=" & .consts(4).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_F=" & .consts(5).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",offset=" & .offset.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",equation=" & .equation.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",dform=" & .dform.ToString & ",rangemin=" & .rangemin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangemax=" & .rangemax.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangeminri=" & .rangeminri.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangemaxri=" & .rangemaxri.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",i=" & .i.ToString, "i=" & globals.scales.items(scaleindex).i.ToString)
            End With
        End If
        'if we succeeded in database, lets update any methods that use this scale
        If ok Then
            For i = 0 To globals.methods.items.Count - 1
                ' This compares against the list entry's name, which is still the old name here
                ' because copycontents runs only at the end. Moving that copy earlier would stop
                ' methods being renamed.
                If globals.methods.items(i).scale = globals.scales.items(scaleindex).name Then
                    globals.methods.items(i).scale = newscale.name
                    ' Each renamed method is written back at once, keyed by that method's own i.
                    SQL.Edit_Table("methods", "scale='" & SQL.FormatString(globals.methods.items(i).scale) & "'", "i=" & globals.methods.items(i).i.ToString)
                End If
                If globals.methods.items(i).secscale = globals.scales.items(scaleindex).name Then
                    globals.methods.items(i).secscale = newscale.name
                    SQL.Edit_Table("methods", "secscale='" & SQL.FormatString(globals.methods.items(i).secscale) & "'", "i=" & globals.methods.items(i).i.ToString)
                End If
            Next
        End If
        SQL.DB_Open(False, "", "")

        'update the dataset
        If ok Then globals.Scales.copycontents(newscale, globals.scales.items(scaleindex))
        Return ok
    End Function

    ''' <summary>
    ''' Searches the list from the start and returns the position of the first match. With checkname
    ''' True it matches the name; with False it matches the id. For example, with angular and iss
    ''' loaded, findindex("iss") returns 1, while findindex("x") walks to Count and returns -1.
    ''' </summary>
    Function findindex(ByVal scalename As String, Optional ByVal checkname As Boolean = True) As Integer
        'function to return the index of a scale in the dataset.
        'accepts scale's id or name
        'returns -1 if it can't find the scale
        Dim i As Integer, completed As Boolean

        i = 0
        completed = False
        Do
            ' Reaching Count ends the loop before items(i) is indexed, so an empty list returns -1
            ' without an exception.
            If i = globals.Scales.items.Count() Then
                completed = True
            ElseIf checkname And scalename = globals.Scales.items(i).name Then
                completed = True
            ElseIf (Not checkname) And scalename = globals.Scales.items(i).id Then
                completed = True
            Else
                i = i + 1
            End If
        Loop Until completed
        If i = globals.Scales.items.Count() Then
            Return -1
        Else
            Return i
        End If
    End Function

    ''' <summary>
    ''' Same scan as findindex by name, but returns the matching scale's id, or "--" when no name
    ''' matches.
    ''' </summary>
    Function returnid(ByVal scalename As String) As String
        'returns the id belonging to the scale

        Dim i As Integer, completed As Boolean

        i = 0
        completed = False
        Do
            If i = globals.Scales.items.Count() Then
                completed = True
            ElseIf scalename = globals.Scales.items(i).name Then
                completed = True
            Else
                i = i + 1
            End If
        Loop Until completed
        If i = globals.Scales.items.Count() Then
            Return "--"
        Else
            Return globals.Scales.items(i).id
        End If
    End Function

    ''' <summary>
    ''' Reads one named scale from the library database, field by field. It then adds the scale to
    ''' the configuration only if no existing scale has the same name or, failing that, the same id.
    ''' Returns True when the scale is added and False for a duplicate; add gives the new row its
    ''' key.
    ''' </summary>
    Public Function loadlibraryscale(ByVal scaletoload As String) As Boolean
        Dim sqlstring As String = ""
        Dim newscale As New classscale
        Dim scaleindex As Integer

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\libraryscales.sdf", "<database-password>")
        ' Each field is a separate query on the same name condition, and the result is written
        ' through ByRef straight into the new scale's field.
        SQL.Get_Text_Generic("name", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.name)
        SQL.Get_Text_Generic("codeno", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.codeno)
        SQL.Get_Text_Generic("id", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.id)
        SQL.Get_Text_Generic("const_A", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(0))
        SQL.Get_Text_Generic("const_B", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(1))
        SQL.Get_Text_Generic("const_C", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(2))
        SQL.Get_Text_Generic("const_D", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(3))
        SQL.Get_Text_Generic("const_E", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(4))
        SQL.Get_Text_Generic("const_F", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.consts(5))
        SQL.Get_Text_Generic("offset", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.offset)
        SQL.Get_Text_Generic("equation", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.equation)
        SQL.Get_Text_Generic("dform", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.dform)
        SQL.Get_Text_Generic("rangemin", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.rangemin)
        SQL.Get_Text_Generic("rangemax", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.rangemax)
        SQL.Get_Text_Generic("rangeminri", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.rangeminri)
        SQL.Get_Text_Generic("rangemaxri", "scales", "name='" & SQL.FormatString(scaletoload) & "'", newscale.rangemaxri)
        SQL.DB_Open(False, "", "")

        'we are now ready to do the hard part of importing the database.
        scaleindex = globals.Scales.findindex(newscale.name)
        ' Name is checked first; the id check then catches a library scale with a new name but an
        ' id already in use.
        If scaleindex < 0 Then scaleindex = globals.scales.findindex(newscale.id, False)
        If scaleindex < 0 Then
            globals.scales.add(newscale)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' True only when singleusbdiskname reports a disk and fills filename with its root, and that
    ''' disk's Scales folder holds at least one .usc file.
    ''' </summary>
    Public Function availableonUSB() As Boolean
        Dim filename As String = ""
        Dim result As Boolean = False

        If colourandconnect.usbdisk.singleusbdiskname(filename) Then
            If System.IO.Directory.Exists(filename & "\Scales") Then
                Dim dir As New System.IO.DirectoryInfo(filename & "\Scales")
                Dim file() As System.IO.FileInfo
                file = dir.GetFiles("*.usc")
                If file.Length > 0 Then result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fills scales with the bare file names of the .usc files on the USB disk. Calling
    ''' availableonUSB first guarantees at least one file, so the ReDim bound is never negative.
    ''' When the function returns False, scales is left untouched.
    ''' </summary>
    Public Function availabeonUSB(ByRef scales() As String) As Boolean
        Dim filename As String = ""
        Dim result As Boolean = False
        Dim i As Integer

        If availableonUSB() Then
            If colourandconnect.usbdisk.singleusbdiskname(filename) Then
                Dim dir As New System.IO.DirectoryInfo(filename & "\Scales")
                Dim file() As System.IO.FileInfo
                file = dir.GetFiles("*.usc")
                ReDim scales(file.Length - 1)
                For i = 0 To file.Length - 1
                    scales(i) = file(i).Name
                Next
                result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same test as availableonUSB, but on the fixed SD card folder.
    ''' </summary>
    Public Function availableonSD() As Boolean
        Dim result As Boolean = False

        If System.IO.Directory.Exists("\SDMemory\ADP400\User\Scales") Then
            Dim dir As New System.IO.DirectoryInfo("\SDMemory\ADP400\User\Scales")
            Dim file() As System.IO.FileInfo
            file = dir.GetFiles("*.usc")
            If file.Length > 0 Then result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' SD counterpart of availabeonUSB; the availability check again ensures the array has at least
    ''' one slot.
    ''' </summary>
    Public Function availabeonSD(ByRef scales() As String) As Boolean
        Dim result As Boolean = False
        Dim i As Integer

        If availableonSD() Then
            Dim dir As New System.IO.DirectoryInfo("\SDMemory\ADP400\User\Scales")
            Dim file() As System.IO.FileInfo
            file = dir.GetFiles("*.usc")
            ReDim scales(file.Length - 1)
            For i = 0 To file.Length - 1
                scales(i) = file(i).Name
            Next
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Finds the selected method's primary scale and copies the method's equation constants and
    ''' tube length into optics.result, as that scale's equation code needs them. A missing scale,
    ''' or a code outside 102 to 107, changes nothing.
    ''' </summary>
    Public Sub initialisescale()
        Dim i As Integer


        'actions here are calld based on the equation calculated from scale.items(i).equation

        i = globals.scales.findindex(globals.methods.items(globals.methods.selected).scale)
        If i < 0 Then Exit Sub

        ' Equation is stored as Single and rounded to an integer for the match, so 102.0 selects
        ' case 102.
        Select Case CInt(globals.scales.items(i).equation)
            Case 102
                optics.result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
                optics.result.tubelength = globals.methods.items(globals.methods.selected).tubelength

            Case 107
                optics.result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
                optics.result.tubelength = globals.methods.items(globals.methods.selected).tubelength
                optics.result.eqconsts(4) = globals.methods.items(globals.methods.selected).eqconsts(4)

            Case 103
                optics.result.eqconsts(2) = globals.methods.items(globals.methods.selected).eqconsts(2)
                optics.result.tubelength = globals.methods.items(globals.methods.selected).tubelength

            Case 104
                'purity uses a reference solution (for ADS instruments only)
                If CInt(globals.scales.items(i).consts(1)) = 0 Then
                    optics.result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
                End If

            Case 105
                optics.result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
                optics.result.tubelength = globals.methods.items(globals.methods.selected).tubelength
            Case 106
                optics.result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
        End Select
    End Sub


    ''' <summary>
    ''' For a name match, returns the list entry itself, so changes to the result change the list.
    ''' Otherwise returns a new placeholder named "-" that is not in the list.
    ''' </summary>
    Function returnscale(ByVal scalename As String) As classscale
        Dim i As Integer

        i = findindex(scalename)
        If i >= 0 Then
            Return globals.scales.items(i)
        Else
            Dim empty As New classScale
            empty.name = "-"
            Return empty
        End If
    End Function

    ''' <summary>
    ''' One scale: name, id, display format, six equation constants with an equation code, an offset
    ''' and range limits. The i field is its key in the scales table and must be kept for save and
    ''' edit to reach the right row.
    ''' </summary>
    Public Class classscale
        Public i As Long
        Public name As String
        Public codeno As String 'used for user-added scales so that users can save into a file and scale will adapt to the other instrument.
        ''' <summary>
        ''' Holds the decimal places in the high nibble and 5 minus them in the low nibble: 3 places
        ''' gives (3 &lt;&lt; 4) + 2 = 50.
        ''' </summary>
        Public dform As Integer 'division of the scale
        Public id As String
        ''' <summary>
        ''' New allocates indexes 0 to 6; this class reads and writes only 0 to 5, which map to
        ''' constants A to F.
        ''' </summary>
        Public consts() As Single
        Public equation As Single
        Public offset As Single
        Public rangemin As Single
        Public rangemax As Single
        Public rangeminri As Single
        Public rangemaxri As Single

        ''' <summary>
        ''' Writes all fields over the table row whose key equals this scale's i and returns the
        ''' update's result. The in-memory list is not touched.
        ''' </summary>
        Public Function save() As Boolean
            Dim result As Boolean = False

            'saves changes made to a scale in the class to the database
            'Build sql string
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<database-password>")
            result = SQL.Edit_Table("scales", "name='" & SQL.FormatString(name) & "',codeno='" & SQL.FormatString(codeno) & "',id='" & SQL.FormatString(id) & "',const_A=" & consts(0).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_B=" & consts(1).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_C=" & consts(2).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_D=" & consts(3).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_E=" & consts(4).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",const_F=" & consts(5).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",offset=" & offset.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",equation=" & equation.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",dform=" & dform.ToString & ",rangemin=" & rangemin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangemax=" & rangemax.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangeminri=" & rangeminri.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",rangemaxri=" & rangemaxri.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",i=" & i.ToString, "i=" & i.ToString)
            SQL.DB_Open(False, "", "")
            Return result
        End Function

        ''' <summary>
        ''' Reads a "key = value" text file. Lines are split on carriage return, a leading line feed
        ''' is stripped from each key, and key and value are trimmed and lowercased. Each recognised
        ''' key sets one bit in loadedproperties, from title (1) to scale type (1024). The result is
        ''' True only when all eleven bits are set, giving 2047 = 2^11 - 1. Equation has no bit, so
        ''' a file without it still loads, with equation 1.
        ''' </summary>
        Function loadfromfile(ByRef filename As String) As Boolean
            'returns false if the file is invalid
            Dim result As Boolean = False

            If System.IO.File.Exists(filename) Then
                Dim oReader As IO.StreamReader = New IO.StreamReader(filename)
                Dim page As String
                Dim lines() As String
                Dim i As Integer
                Dim parts() As String
                Dim tempstr1, tempstr2 As String
                Dim loadedproperties As Integer 'this is used to ensure that all the properties of the file have been loaded

                page = oReader.ReadToEnd()
                lines = page.Split(New [Char]() {Chr(13)})
                i = 0
                loadedproperties = 0
                equation = 1 'as this is typically 1 in a new scale, we set it first off in case the file we are reading does not set
                'the equation variable (some user-generated scale files may never do this if they have never edited the equation value to be different to 1 !
                Do While i < lines.Length
                    If lines(i).Contains("=") Then
                        ' A value that contains a further equals sign is cut there, since only
                        ' parts(1) is used.
                        parts = lines(i).Split(New [Char]() {"="c})
                        tempstr1 = Trim(parts(0)).ToLower
                        If tempstr1.Length > 0 AndAlso tempstr1.Substring(0, 1) = Chr(10) Then tempstr1 = tempstr1.Substring(1)
                        tempstr2 = Trim(parts(1)).ToLower

                        Select Case tempstr1
                            Case "title"   'name
                                ' Names are cut to 20 characters, and ids to 2 below; both stay
                                ' lowercased.
                                If tempstr2.Length > 20 Then tempstr2 = tempstr2.Substring(0, 20)
                                name = tempstr2
                                loadedproperties = loadedproperties Or 1
                            Case "scale id"
                                If tempstr2.Length > 2 Then tempstr2 = tempstr2.Substring(0, 2)
                                id = tempstr2
                                loadedproperties = loadedproperties Or 2
                            Case "resolution d.p." 'just copy the decimal places over and populate to the database and class as d_a_f (which denotes decimal places
                                Try
                                    ' Encodes the decimal places in dform's format: "2" gives (2
                                    ' << 4) + 3 = 35. A value that does not convert leaves dform
                                    ' and the bit unchanged.
                                    dform = (CInt(tempstr2) << 4) + (5 - CInt(tempstr2))
                                    loadedproperties = loadedproperties Or 4
                                Catch ex As Exception
                                End Try
                            Case "constant a"
                                Try
                                    ' CSng follows the current culture, matching how savetofile
                                    ' writes the constants with ToString.
                                    consts(0) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 8
                                Catch ex As Exception
                                End Try
                            Case "constant b"
                                Try
                                    consts(1) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 16
                                Catch ex As Exception
                                End Try
                            Case "constant c"
                                Try
                                    consts(2) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 32
                                Catch ex As Exception
                                End Try
                            Case "constant d"
                                Try
                                    consts(3) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 64
                                Catch ex As Exception
                                End Try
                            Case "constant e"
                                Try
                                    consts(4) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 128
                                Catch ex As Exception
                                End Try
                            Case "constant f"
                                Try
                                    consts(5) = CSng(tempstr2)
                                    loadedproperties = loadedproperties Or 256
                                Catch ex As Exception
                                End Try
                            Case "x units"
                                ' Values were lowercased above, so "R.I. - 1.33" also matches.
                                ' Other numbers become the offset, unreadable ones give 0, and the
                                ' bit is set either way.
                                If tempstr2 = "r.i. - 1.33" Then
                                    offset = -1.33
                                Else
                                    Try
                                        offset = CSng(tempstr2)
                                    Catch ex As Exception
                                        offset = 0
                                    End Try
                                End If
                                loadedproperties = loadedproperties Or 512
                            Case "scale type"
                                ' The type is not stored; the bit only confirms that the file
                                ' declares a polarimeter scale.
                                If tempstr2.Contains("polarimeter") Then loadedproperties = loadedproperties Or 1024
                            Case "equation"
                                Try
                                    equation = CSng(tempstr2)
                                Catch ex As Exception
                                End Try
                        End Select
                    End If
                    i = i + 1
                Loop
                oReader.Close()

                If loadedproperties = 2 ^ 11 - 1 Then result = True
            End If
            Return result 'true if read all properties successfully, else false

        End Function

        ''' <summary>
        ''' Writes the scale, one line per property, in the same "key = value" layout that
        ''' loadfromfile reads. It includes the fixed polarimeter type line so a saved file passes
        ''' the reload check. Code number and range limits are not written. Any existing file is
        ''' overwritten, and the result is False if a write throws.
        ''' </summary>
        Function savetofile(ByRef filename As String) As Boolean
            Dim result As Boolean = True
            Dim oWriter As IO.StreamWriter = New IO.StreamWriter(filename, False)
            Dim decplaces As Integer

            ' Recovers the decimal places from the high nibble: dform 35 is &H23, giving 2.
            decplaces = (dform And &HF0) >> 4
            Try
                oWriter.WriteLine("Title = " & name)
                oWriter.WriteLine("Scale ID = " & id)
                oWriter.WriteLine("Resolution D.P. = " & decplaces.ToString)
                oWriter.WriteLine("Constant A = " & consts(0).ToString)
                oWriter.WriteLine("Constant B = " & consts(1).ToString)
                oWriter.WriteLine("Constant C = " & consts(2).ToString)
                oWriter.WriteLine("Constant D = " & consts(3).ToString)
                oWriter.WriteLine("Constant E = " & consts(4).ToString)
                oWriter.WriteLine("Constant F = " & consts(5).ToString)
                oWriter.WriteLine("X Units = " & offset.ToString)
                oWriter.WriteLine("Scale Type = polarimeter")
                oWriter.WriteLine("Equation = " & equation.ToString)
            Catch ex As Exception
                result = False
            End Try
            oWriter.Close()
            Return result
        End Function

        ''' <summary>
        ''' True when any stored field differs, including the database key i; with ignorename set, a
        ''' name change alone is not a difference. Singles are compared exactly.
        ''' </summary>
        Public Function different(ByVal comparescale As classScale, Optional ByVal ignorename As Boolean = False) As Boolean
            Dim result As Boolean = False
            If i <> comparescale.i Then result = True 'if the database index is different.
            If Not ignorename Then
                If name <> comparescale.name Then result = True
            End If
            If codeno <> comparescale.codeno Then result = True
            If dform <> comparescale.dform Then result = True
            If id <> comparescale.id Then result = True
            Dim j As Integer
            For j = 0 To 5
                If consts(j) <> comparescale.consts(j) Then result = True
            Next
            If equation <> comparescale.equation Then result = True
            If offset <> comparescale.offset Then result = True
            If rangemin <> comparescale.rangemin Then result = True
            If rangemax <> comparescale.rangemax Then result = True
            If rangeminri <> comparescale.rangeminri Then result = True
            If rangemaxri <> comparescale.rangemaxri Then result = True


            Return result
        End Function

        ''' <summary>
        ''' Defaults for a new scale: a constants array with indexes 0 to 6, name and id "-",
        ''' equation 1, two decimal places (dform 35) and an offset of -1.33. The range fields stay
        ''' at zero.
        ''' </summary>
        Sub New()
            Dim i As Integer

            ReDim consts(6)
            name = "-"
            id = "-"
            codeno = ""
            equation = 1
            For i = 0 To 5
                consts(0) = 0
            Next
            dform = 35
            offset = -1.33
            rangeminri = 0
            rangemaxri = 0
        End Sub
    End Class
End Class
