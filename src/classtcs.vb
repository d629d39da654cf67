' Keeps a list of classtc records (a name, a short id, an equation number and six constants) in
' step with the tcs database table and with text files. Records enter the list through
' loadfromdatabase, initialise or add, and leave through remove or removeall; each of these, and
' edit, also applies the change to the table so list and table match. A single classtc can be read
' from or written to a text file of "Key = value" lines. The list is always reached through the
' tcs reference rather than Me, and edit also carries a rename into methods.items. The
' availability functions look for *.utc files in a TCs folder on a USB disk or in a fixed folder.
Option Strict Off
Option Explicit On
Imports System.IO
Public Class classtcs
    Public Class classtc
        ''' <summary>
        ''' Row key shared with the i column of the tcs table; remove and edit locate database rows
        ''' by this value.
        ''' </summary>
        Public i As Long
        Public name As String
        Public codeno As String
        Public id As String
        Public consts(6) As Single
        Public equation As Single
        ''' <summary>
        ''' Returns True only when all ten recognised keys were found and parsed, i.e. flags reaches
        ''' 1023 (bits 1, 2, 4 … 512 all set); fields are still overwritten by whatever lines did
        ''' parse, so a False result can leave the object partly loaded.
        ''' </summary>
        Public Function loadfromfile(ByRef filename As String) As Boolean

            Dim complete As Boolean = False
            Dim flags As Integer
            If File.Exists(filename) Then
                Dim textfilereader As New System.IO.StreamReader(filename)
                Dim filecontents As String
                Try
                    filecontents = textfilereader.ReadToEnd
                Finally
                    textfilereader.Close()
                End Try
                ' Splitting on CR alone leaves the LF of a CRLF pair at the start of the next
                ' line, which is stripped from the key below.
                Dim lines() As String = filecontents.Split(vbCr)
                Dim attr_name As String
                Dim value As String
                Dim lineparam() As String
                Dim i As Integer = 0
                flags = 0
                ' Default used when the file has no parsable Equation line.
                equation = 1

                While i < lines.Length
                    If lines(i).Contains("=") Then
                        ' Only the text between the first and second "=" is kept as the value, so
                        ' a value that itself contains "=" is cut short.
                        lineparam = lines(i).Split("=")
                        attr_name = Trim(lineparam(0)).ToLower
                        If attr_name.StartsWith(vbLf) Then attr_name = attr_name.Substring(1)
                        ' Values are lowercased, so a loaded title such as "Sugar" is stored as
                        ' "sugar" and must be matched that way by findindex.
                        value = Trim(lineparam(1)).ToLower
                        Select Case attr_name
                            Case "title"
                                ' Titles are cut to 16 characters, e.g. "international sugar
                                ' scale" becomes "international su".
                                If value.Length > 16 Then
                                    value = value.Substring(0, 16)
                                End If
                                name = value
                                flags = flags Or 1
                            Case "tc id"
                                If value.Length > 2 Then
                                    value = value.Substring(0, 2)
                                End If
                                id = value
                                flags = flags Or 2
                            Case "tc type"
                                ' The type adds no field; it only sets its flag bit when it
                                ' mentions polarimeter, so any other type makes the load report
                                ' incomplete.
                                If value.Contains("polarimeter") Then
                                    flags = flags Or 4
                                End If
                            Case "equation"
                                Try
                                    ' CInt rounds, so "2.6" stores 3; a non-numeric value throws,
                                    ' is swallowed, and leaves the bit unset so the file counts as
                                    ' incomplete.
                                    equation = CInt(value)
                                    flags = flags Or 8
                                Catch ex As Exception
                                End Try
                            Case "constant a"
                                Try
                                    ' CSng parses with the current culture, the same culture
                                    ' savetofile uses when writing the constants.
                                    consts(0) = CSng(value)
                                    flags = flags Or 16
                                Catch ex As Exception
                                End Try
                            Case "constant b"
                                Try
                                    consts(1) = CSng(value)
                                    flags = flags Or 32
                                Catch ex As Exception
                                End Try
                            Case "constant c"
                                Try
                                    consts(2) = CSng(value)
                                    flags = flags Or 64
                                Catch ex As Exception
                                End Try
                            Case "constant d"
                                Try
                                    consts(3) = CSng(value)
                                    flags = flags Or 128
                                Catch ex As Exception
                                End Try
                            Case "constant e"
                                Try
                                    consts(4) = CSng(value)
                                    flags = flags Or 256
                                Catch ex As Exception
                                End Try
                            Case "constant f"
                                Try
                                    consts(5) = CSng(value)
                                    flags = flags Or 512
                                Catch ex As Exception
                                End Try
                        End Select
                    End If
                    i += 1
                End While
                textfilereader.Close()
                ' 1023 = 1+2+4+8+16+32+64+128+256+512, one bit per key case above.
                If flags = 1023 Then complete = True

            End If

            Return complete
        End Function

        ''' <summary>
        ''' Writes the ten keys in the form loadfromfile expects, always with a polarimeter type
        ''' line, so a saved file with an id of at most two characters reloads as complete; codeno
        ''' and i are not written.
        ''' </summary>
        Public Function savetofile(ByRef filename As String) As Boolean

            Dim result As Boolean = True

            Dim textfilewriter As New System.IO.StreamWriter(filename, False)
            Try

                textfilewriter.WriteLine("Title = " + name)
                textfilewriter.WriteLine("TC ID = " + id)
                textfilewriter.WriteLine("TC Type = polarimeter")
                textfilewriter.WriteLine("Equation = " + equation.ToString)
                textfilewriter.WriteLine("Constant A = " + consts(0).ToString)
                textfilewriter.WriteLine("Constant B = " + consts(1).ToString)
                textfilewriter.WriteLine("Constant C = " + consts(2).ToString)
                textfilewriter.WriteLine("Constant D = " + consts(3).ToString)
                textfilewriter.WriteLine("Constant E = " + consts(4).ToString)
                textfilewriter.WriteLine("Constant F = " + consts(5).ToString)


            Catch ex As Exception
                ' A write failure is reported through the return value instead of being raised.
                result = False
            End Try
            textfilewriter.Close()
            Return result


        End Function

        ''' <summary>
        ''' Defaults mark an unset record with "-" for name and id, no constants and equation 1.
        ''' </summary>
        Public Sub New()

            name = "-"
            id = "-"
            codeno = ""
            Dim i As Integer
            For i = 0 To 5 Step 1
                consts(i) = 0
            Next i
            equation = 1

        End Sub

        ' Function to compare the object values with the values of the comparing object passed as parameter 
        Public Function different(ByVal comparetc As classtc, Optional ByVal ignorename As Boolean = False) As Boolean
            Dim result As Boolean = False


            If (i <> comparetc.i) Then
                result = True
            End If
            If ignorename = False Then
                If (name <> comparetc.name) Then
                    result = True
                End If
            End If

            If (codeno <> comparetc.codeno) Then
                result = True
            End If

            If (id <> comparetc.id) Then
                result = True
            End If

            Dim j As Integer
            For j = 0 To 5 Step 1
                If (consts(j) <> comparetc.consts(j)) Then
                    result = True
                End If
            Next

            If (equation <> comparetc.equation) Then
                result = True
            End If

            Return (result)
        End Function

    End Class

    Public items As New List(Of classtc)

    ''' <summary>
    ''' Empties both the table and the list, then rebuilds the default set: three records, plus a
    ''' fourth when instrument.isADS is set.
    ''' </summary>
    Public Sub initialise()

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        SQL.Delete_All(("tcs"))
        tcs.items.Clear()
        Dim tcitem As classtc
        tcitem = New classtc
        ' add overwrites this with the table's highest i plus one, so the list count here does not
        ' end up as the key.
        tcitem.i = tcs.items.Count
        tcitem.name = "none"
        tcitem.id = "nc"
        tcitem.equation = 0
        tcs.add(tcitem)
        tcitem = New classtc
        tcitem.i = tcs.items.Count
        tcitem.name = "sugar"
        tcitem.id = "sc"
        tcitem.equation = 2
        tcs.add(tcitem)
        tcitem = New classtc
        tcitem.i = tcs.items.Count
        tcitem.name = "quartz"
        tcitem.id = "qc"
        tcitem.equation = 0
        tcs.add(tcitem)
        If instrument.isADS Then
            tcitem = New classtc
            tcitem.i = tcs.items.Count
            tcitem.name = "tropical sugar"
            tcitem.id = "tc"
            tcitem.equation = 4
            tcs.add(tcitem)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the list from the tcs table, replacing its contents; it returns True even when
    ''' Get_Table fails, leaving the list empty.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean

        Dim ncols As Integer
        Dim errormessage As String = ""
        Dim valid As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim nrows As Integer
        ' Indexed as (column, row); the array has room for 21 columns and 201 rows.
        Dim columns(20, 200) As String

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        tcs.items.Clear()
        ' Rows are read by column position: 0 name, 1 id, 2 to 7 constants A to F, 8 equation, 9
        ' codeno, 10 i.
        valid = SQL.Get_Table(("tcs"), columns, ncols, nrows, "i", "*", "")
        If valid Then
            i = 0
            While i < nrows
                Dim tcitem As New classtc
                tcitem.name = columns(0, i)
                tcitem.id = columns(1, i)
                j = 0
                While j <= 5
                    ' With Option Strict Off the string cell is converted to Single implicitly; a
                    ' non-numeric cell throws here.
                    tcitem.consts(j) = columns(j + 2, i)

                    j = j + 1
                End While
                tcitem.equation = columns(8, i)
                tcitem.codeno = columns(9, i)
                tcitem.i = columns(10, i)
                tcs.items.Add(tcitem)
                i = i + 1
            End While
        End If

        SQL.DB_Open(False, "", "")
        Return True

    End Function

    ''' <summary>
    ''' Linear search that returns the first match by name when checkname is True, otherwise by id,
    ''' and -1 when nothing matches; with items none, sugar, quartz, findindex("sugar") gives 1 and
    ''' findindex("qc", False) gives 2.
    ''' </summary>
    Public Function findindex(ByVal tcname As String, Optional ByVal checkname As Boolean = True) As Integer

        Dim i As Integer = 0
        Dim result As Integer
        Dim complete As Boolean = False


        While Not complete
            If i = tcs.items.Count Then
                complete = True
            ElseIf checkname And tcname = tcs.items.Item(i).name Then
                complete = True
            ElseIf Not checkname And tcname = tcs.items.Item(i).id Then
                complete = True
            Else
                i += 1
            End If
        End While
        If i = tcs.items.Count Then
            result = -1
        Else
            result = i
        End If
        Return (result)

    End Function

    ''' <summary>
    ''' Looks a record up by name and returns its id, or "--" when no record has that name.
    ''' </summary>
    Public Function returnid(ByVal tcname As String) As String

        Dim i As Integer = 0
        Dim result As String
        Dim complete As Boolean = False


        While Not complete
            If i = tcs.items.Count Then
                complete = True
            ElseIf tcname = tcs.items.Item(i).name Then
                complete = True
            Else
                i += 1
            End If
        End While
        If i = tcs.items.Count Then
            result = "--"
        Else
            result = tcs.items.Item(i).id
        End If
        Return (result)

    End Function

    ''' <summary>
    ''' Copies element by element, so destination keeps its own consts array and any reference to it
    ''' held in the list stays valid.
    ''' </summary>
    Public Sub copycontents(ByRef source As classtc, ByRef destination As classtc)

        destination.name = source.name
        destination.id = source.id
        Dim j As Integer = 0
        While j <= 5
            destination.consts(j) = source.consts(j)

            j = j + 1
        End While
        destination.equation = source.equation
        destination.codeno = source.codeno
        destination.i = source.i

    End Sub

    ''' <summary>
    ''' Deletes the first record with this name from the list, then deletes the table row whose i
    ''' equals that record's key.
    ''' </summary>
    Public Function remove(ByVal tcname As String) As Boolean

        Dim index, id As Integer

        index = tcs.findindex(tcname, True)
        ' The key must be read before the item leaves the list, since it is needed for the
        ' database delete afterwards.
        id = tcs.items.Item(index).i
        tcs.items.Remove(tcs.items.Item(index))
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        SQL.Remove_From_Table(("tcs"), "i", id.ToString)
        SQL.DB_Open(False, "", "")
        Return True

    End Function

    Public Function removeall() As Boolean

        tcs.items.Clear()
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        SQL.Delete_All("tcs")
        SQL.DB_Open(False, "", "")
        Return True

    End Function

    ''' <summary>
    ''' Gives the record a new key one above the current maximum i in the table, inserts it, then
    ''' appends the same object to the list, so the caller's object and the list entry are shared.
    ''' </summary>
    Public Function add(ByRef newtc As classtc) As Boolean

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        With newtc
            .i = SQL.Max("tcs", "i", "") + 1
            ' Numbers are written with the invariant culture so a decimal comma in the local
            ' culture cannot break the SQL text; strings pass through SQL.FormatString before
            ' quoting.
            SQL.Add_To_Table(("tcs"), "name,codeno,id,const_A,const_B,const_C,const_D,const_E,const_F,equation,i", "'" + SQL.FormatString(.name) + "','" + SQL.FormatString(.codeno) + "','" + SQL.FormatString(.id) + "'," + .consts(0).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .consts(1).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .consts(2).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .consts(3).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .consts(4).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .consts(5).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .equation.ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + .i.ToString)
        End With
        SQL.DB_Open(False, "", "")
        tcs.items.Add(newtc)
        Return True

    End Function

    ''' <summary>
    ''' Updates the table row keyed by the existing record's i, carries a name change into methods,
    ''' and only then copies newtc into the list entry at tcindex.
    ''' </summary>
    Public Function edit(ByRef newtc As classtc, ByVal tcindex As Integer) As Boolean

        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "DB_PASSWORD")
        With newtc
            SQL.Edit_Table(("tcs"), "name='" + SQL.FormatString(.name) + "',codeno='" + SQL.FormatString(.codeno) + "',id='" + SQL.FormatString(.id) + "',const_A=" + .consts(0).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",const_B=" + .consts(1).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",const_C=" + .consts(2).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",const_D=" + .consts(3).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",const_E=" + .consts(4).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",const_F=" + .consts(5).ToString(System.Globalization.CultureInfo.InvariantCulture) + ",equation=" + .equation.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",i=" + .i.ToString, "i=" + tcs.items.Item(tcindex).i.ToString)
        End With
        Dim i As Integer
        ' These comparisons use the old name still held in the list, which is why copycontents
        ' runs last; every method whose tc or sectc matched is renamed in memory and in the
        ' methods table.
        For i = 0 To methods.items.Count - 1
            If (methods.items.Item(i).tc = tcs.items.Item(tcindex).name) Then
                methods.items.Item(i).tc = newtc.name
                SQL.Edit_Table("methods", "tc='" + SQL.FormatString(methods.items.Item(i).tc) + "'", "i=" + methods.items.Item(i).i.ToString)
            End If
            If (methods.items.Item(i).sectc = tcs.items.Item(tcindex).name) Then
                methods.items.Item(i).sectc = newtc.name
                SQL.Edit_Table("methods", "sectc='" + SQL.FormatString(methods.items.Item(i).sectc) + "'", "i=" + methods.items.Item(i).i.ToString)
            End If
        Next
        SQL.DB_Open(False, "", "")
        tcs.copycontents(newtc, tcs.items.Item(tcindex))
        Return True

    End Function

    ''' <summary>
    ''' True only when a single USB disk name is reported, it has a TCs folder, and that folder
    ''' holds at least one .utc file.
    ''' </summary>
    Public Function availableonUSB() As Boolean

        Dim usbdiskname As String = ""
        Dim result As Boolean = False
        Dim d As DirectoryInfo
        Dim di As FileInfo()


        If colourandconnect.usbdisk.singleusbdiskname(usbdiskname) Then
            If Directory.Exists(usbdiskname + "\TCs") Then
                'List the files in the user folder
                d = New DirectoryInfo(usbdiskname + "\TCs")
                di = d.GetFiles("*.utc")
                If di.Length > 0 Then
                    result = True
                End If
            End If
        End If

        Return (result)

    End Function

    ''' <summary>
    ''' Fills the caller's array with the .utc file names (without folder) from the USB TCs folder;
    ''' when no files are available the array is left as it was and False is returned.
    ''' </summary>
    Public Function availabeonUSB(ByRef tcs() As String) As Boolean

        Dim usbdiskname As String = ""
        Dim result As Boolean = False
        Dim d As DirectoryInfo
        Dim di As FileInfo()
        Dim i As Integer

        If availableonUSB() Then
            If colourandconnect.usbdisk.singleusbdiskname(usbdiskname) Then
                'List the files in the user folder
                d = New DirectoryInfo(usbdiskname + "\TCs")
                di = d.GetFiles("*.utc")
                ' di.Length is at least one here, because availableonUSB already confirmed that
                ' files exist.
                ReDim tcs(di.Length - 1)
                For i = 0 To di.Length - 1
                    tcs(i) = di(i).Name
                Next
                result = True
            End If
        End If

        Return (result)

    End Function

    ''' <summary>
    ''' Same check as availableonUSB but against the fixed user TCs folder, with no disk lookup.
    ''' </summary>
    Public Function availableonSD() As Boolean

        Dim result As Boolean = False
        Dim d As DirectoryInfo
        Dim di As FileInfo()


        If Directory.Exists("\SDMemory\ADP400\User\TCs") Then
            'List the files in the user folder
            d = New DirectoryInfo("\SDMemory\ADP400\User\TCs")
            di = d.GetFiles("*.utc")
            If di.Length > 0 Then
                result = True
            End If
        End If

        Return (result)

    End Function

    ''' <summary>
    ''' Like availabeonUSB, returns bare .utc file names from the fixed user TCs folder and leaves
    ''' the array untouched when none are found.
    ''' </summary>
    Public Function availabeonSD(ByRef tcs() As String) As Boolean

        Dim result As Boolean = False
        Dim d As DirectoryInfo
        Dim di As FileInfo()
        Dim i As Integer

        If availableonSD() Then
            'List the files in the user folder
            d = New DirectoryInfo("\SDMemory\ADP400\User\TCs")
            di = d.GetFiles("*.utc")
            ReDim tcs(di.Length - 1)
            For i = 0 To di.Length - 1
                tcs(i) = di(i).Name
            Next
            result = True
        End If

        Return (result)

    End Function

End Class
