Option Explicit On

Imports Microsoft.WindowsCE.Forms
Imports System.Data.SqlServerCe
Public Structure structlang
    'keyrefs() indexes
    Public Enum langitem
        oklower = 16
    End Enum
    Public Const lang_en = 0
    Public Const lang_fr = 1
    Public Const lang_es = 2
    Public Const lang_de = 3
    Public Const lang_bz = 4
    Public Const lang_ru = 5
    Public Const lang_ch = 6
    Public Const lang_tr = 7
    Public Const lang_jp = 8
    Public Const lang_kr = 9

    Public menusetup(,) As Integer
    Public titles() As String
    Public names() As String
    Public values() As String
    Public dialogs() As String
    Public keyrefs() As String
    Public loaded As String
    Public code, version, revision As String

    Private availlang(,) As String

    Public Function standardlanguages() As Integer()
        Dim langnrs() As Integer = {lang_en, lang_fr, lang_es, lang_de, lang_bz, lang_ch, lang_jp}
        If ReturnSOMType() = SOMTypes.tx53 Or ReturnSOMType() = SOMTypes.txul Or instrument.softwareinfo.platform.version >= 39 Then
            ReDim Preserve langnrs(langnrs.Length)
            langnrs(langnrs.Length - 1) = lang_kr
        End If
        Return langnrs

    End Function

    Public Function optionallanguages() As Integer()
        Dim langnrs() As Integer = {lang_ru, lang_tr}
        Return langnrs

    End Function

    Private Sub _loadcolumns()
        Dim loopcolumn, noofcolumns As Integer
        Dim datatype(20), columns(0) As String
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\language.SDF", "<language-db-password>")

        Dim columnsread As Boolean = SQL.Get_Column("column_name", "information_schema.columns", datatype, "", "table_name='Available'")
        loopcolumn = 0
        noofcolumns = 0
        While Not datatype(loopcolumn) = Nothing
            If datatype(loopcolumn).Length = 4 Then
                If datatype(loopcolumn).Substring(0, 1) = "T" Then
                    Try
                        Dim vali As Integer = datatype(loopcolumn).Substring(1, 3)
                        If datatype(loopcolumn).Substring(1, 3) = vali.ToString("000") Then
                            ReDim Preserve columns(columns.Length)
                            columns(columns.Length - 2) = datatype(loopcolumn)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            loopcolumn += 1
        End While
        ReDim Preserve columns(columns.Length - 2)
        ReDim Preserve datatype(loopcolumn - 1)
        noofcolumns = datatype.Count
        SQL.DB_Open(False, "", "")

    End Sub

    Public Function loaddatabaseversion(ByVal keepopen As Boolean) As Integer
        Dim xl, xg, noofversionrecords As Integer
        Dim returnv As Boolean
        Dim dbres(2, 4) As String
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\language.SDF", "<language-db-password>")
        returnv = SQL.Get_Table("Version", dbres, xl, xg, "", "*", "")
        If returnv Then     ' version table was found, set the globals to the version component
            For noofversionrecords = 0 To UBound(dbres, 2) - 1
                If dbres(0, noofversionrecords).ToLower = "code" Then
                    code = dbres(1, noofversionrecords)
                End If
            Next
            For noofversionrecords = 0 To UBound(dbres, 2) - 1
                If dbres(0, noofversionrecords).ToLower = "version" Then
                    version = CInt(dbres(1, noofversionrecords)).ToString("00")
                End If
            Next
            For noofversionrecords = 0 To UBound(dbres, 2) - 1
                If dbres(0, noofversionrecords).ToLower = "revision" Then
                    revision = Chr(CInt(dbres(1, noofversionrecords)) + 65)     ' revision is set as a letter upon capture
                End If
            Next
            For noofversionrecords = 0 To UBound(dbres, 2) - 1
                If dbres(0, noofversionrecords).ToLower = "build" Then
                    revision &= "." & dbres(1, noofversionrecords)     ' revision is (build) number
                End If
            Next
        Else
            code = "unknown"
            version = "unknown"
            revision = "unknown"
        End If

        If Not keepopen Then SQL.DB_Open(False, "", "")
        Return returnv

    End Function

    Public Function languagesinenglish(ByVal langindex As Integer) As String
        Select Case langindex
            Case lang_en : Return "ENGLISH"
            Case lang_fr : Return "FRENCH"
            Case lang_es : Return "SPANISH"
            Case lang_de : Return "GERMAN"
            Case lang_bz : Return "PORTUGUESE"
            Case lang_ru : Return "RUSSIAN"
            Case lang_ch : Return "CHINESE"
            Case lang_tr : Return "TURKISH"
            Case lang_jp : Return "JAPANESE"
            Case lang_kr : Return "KOREAN"
            Case Else : Return ""
        End Select
    End Function

    Public Function englishtoindex(ByVal lang As String) As Integer
        Select Case lang.ToUpper
            Case "ENGLISH" : Return lang_en
            Case "FRENCH" : Return lang_fr
            Case "SPANISH" : Return lang_es
            Case "GERMAN" : Return lang_de
            Case "PORTUGUESE" : Return lang_bz
            Case "RUSSIAN" : Return lang_ru
            Case "CHINESE" : Return lang_ch
            Case "TURKISH" : Return lang_tr
            Case "JAPANESE" : Return lang_jp
            Case "KOREAN" : Return lang_kr
            Case Else : Return -1
        End Select

    End Function

    Public Function loadlanguage(ByVal selectedlanguage As String) As Boolean
        Dim langcol As String
        Dim rowcount, rc2, rowmax As Integer
        Dim mycolumn() As String
        loaddatabaseversion(True)

        ' Only load the requested language if it is not already loaded
        If Not selectedlanguage = loaded Then
            Select Case selectedlanguage.ToUpper
                Case "ENGLISH" : langcol = "T044"
                Case "FRENCH" : langcol = "T033"
                Case "SPANISH" : langcol = "T034"
                Case "GERMAN" : langcol = "T049"
                Case "RUSSIAN" : langcol = "T007"
                Case "PORTUGUESE" : langcol = "T351"
                Case "CHINESE" : langcol = "T086"
                Case "TURKISH" : langcol = "T090"
                Case "JAPANESE" : langcol = "T081"
                Case "KOREAN" : langcol = "T082"
                Case Else : langcol = "T044"    ' Force EN if valid language not selected
            End Select

            rowmax = SQL.Count("titles", "Number", "")
            ReDim titles(rowmax)
            rowmax = SQL.Count("names", "Number", "")
            ReDim names(rowmax)
            rowmax = SQL.Count("value", "Number", "")
            ReDim values(rowmax)
            rowmax = SQL.Count("dialog", "Number", "")
            ReDim dialogs(rowmax)
            rowmax = SQL.Count("keyrefs", "Number", "")
            ReDim keyrefs(rowmax)
            rowmax = SQL.Count("menusetup", "Number", "")
            ReDim mycolumn(rowmax)
            Dim columntext(rowmax) As String

            SQL.Get_Column(langcol, "TITLES", titles, "number", "")
            SQL.Get_Column(langcol, "NAMES", names, "number", "")
            SQL.Get_Column(langcol, "VALUE", values, "number", "")
            SQL.Get_Column(langcol, "KEYREFS", keyrefs, "number", "")
            SQL.Get_Column(langcol, "DIALOG", dialogs, "number", "")
            SQL.Get_Column("LOOKUP", "MENUSETUP", mycolumn, "number", "")
            SQL.Get_Column("DATA", "MENUSETUP", columntext, "number", "")
            Dim menueditems() As String
            ReDim menusetup(100, 30)

            rowcount = 0
            While Not columntext(rowcount) = ""
                menueditems = columntext(rowcount).Split(",")
                menusetup(rowcount, 0) = CInt(menueditems(0))     ' option number
                menusetup(rowcount, 1) = CInt(menueditems(1))     ' number of options
                For rc2 = 0 To menusetup(rowcount, 1) - 1
                    menusetup(rowcount, 2 + rc2) = CInt(menueditems(2 + rc2))       ' valuenames
                    menusetup(rowcount, 12 + rc2) = CInt(menueditems(menusetup(rowcount, 1) + 2 + rc2)) ' valuecode
                Next rc2
                rowcount += 1
            End While

            ' Load the selected language to the System variable
            Dim langrow As Integer
            For rowcount = 0 To UBound(availlang, 1)
                If availlang(0, rowcount).ToUpper = selectedlanguage.ToUpper Then
                    langrow = rowcount
                    Exit For
                End If
            Next

            selectedlanguageinlocal = LCase(availlang(2 + langrow, langrow))

            ' load font for language
            ' consider fonts for eastern languages
            loaded = selectedlanguage
            Dim tempstdfontsize As Integer = 15
            If selectedlanguage.ToLower = "chinese" Or selectedlanguage.ToLower = "japanese" Then
                stdfontface = stdchinfontface
                stdnarrowfontface = stdchinnarrowfontface
                stdfontlangyoffset = 3
                tempstdfontsize = 14 + 0
            ElseIf selectedlanguage.ToLower = "korean" Then
                stdfontface = stdkorefontface
                stdnarrowfontface = stdkorenarrowfontface
                stdfontlangyoffset = -2
                tempstdfontsize = 14
            Else
                stdfontface = stdwestfontface
                stdnarrowfontface = stdwestnarrowfontface
                stdfontlangyoffset = 0
            End If

            If ReturnSOMType() = SOMTypes.tx53 Then
                stdfont = CreateFont(stdfontface, tempstdfontsize, LogFontWeight.Regular, LogFontQuality.ClearType, False)
                stdfontbold = CreateFont(stdfontface, tempstdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType, False)
                stdsmallfontnotbold = CreateFont(stdfontface, 9, LogFontWeight.Regular, LogFontQuality.ClearType, False)
                stdnarrowfont = CreateFont(stdnarrowfontface, tempstdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType, False)
                stdsmallnarrowfont = CreateFont(stdwestnarrowfontface, 13, LogFontWeight.Bold, LogFontQuality.ClearType, False)
                stdfontitalic = CreateFont(stdfontface, tempstdfontsize, LogFontWeight.Regular, LogFontQuality.ClearType, True)
            Else
                stdfont = New Drawing.Font(stdfontface, tempstdfontsize, Drawing.FontStyle.Regular)
                stdfontbold = New Drawing.Font(stdfontface, tempstdfontsize, Drawing.FontStyle.Bold)
                stdsmallfontnotbold = New Drawing.Font(stdfontface, 9, Drawing.FontStyle.Regular)
                stdnarrowfont = New Drawing.Font(stdnarrowfontface, tempstdfontsize, Drawing.FontStyle.Bold)
                stdsmallnarrowfont = New Drawing.Font(stdwestnarrowfontface, 12, Drawing.FontStyle.Bold)
                stdfontitalic = New Drawing.Font(stdfontface, tempstdfontsize, Drawing.FontStyle.Regular)
            End If
        End If

        SQL.DB_Open(False, "", "")
        Return True

    End Function

    Public Function loadavailable(ByVal keepopendb As Boolean) As String(,)
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\language.SDF", "<language-db-password>")

        Dim xl, xg As Integer
        ReDim availlang(20, 20)
        SQL.Get_Table("Available", availlang, xl, xg, "", "*", "")

        If Not keepopendb Then SQL.DB_Open(False, "", "")
        Return availlang

    End Function

    Public Function available(Optional ByVal languagecode As String = "english") As String
        Dim rc, matchindex As Integer
        For rc = 0 To UBound(availlang, 1)
            If LCase(availlang(0, rc)) = languagecode.ToLower Then
                matchindex = rc
                Exit For
            End If
        Next

        available = ""
        rc = 0
        Do
            available &= LCase(availlang(rc + 2, matchindex)) & ","
            rc += 1
        Loop Until availlang(rc + 2, matchindex) = ""
        available = available.Substring(0, available.Length - 1)
    End Function

    Public Function selectablelanguages_string(Optional ByVal inenglish As Boolean = False) As String()
        Dim langs() As String, sellang As String, rc, rc2 As Integer
        If inenglish Then
            langs = lang.available("english").Split(",")
        Else
            langs = lang.available(lang.loaded).Split(",")
        End If

        sellang = ""
        For rc = 0 To UBound(lang.standardlanguages)
            sellang &= langs(lang.standardlanguages()(rc)) & ","
        Next
        For rc2 = 0 To UBound(lang.optionallanguages)
            If (config.service.distriblang And CLng(2 ^ rc2)) Then sellang &= langs(lang.optionallanguages()(rc2)) & ","
        Next
        sellang = sellang.Substring(0, sellang.Length - 1)
        Return sellang.Split(",")

    End Function

    Public Function selectablelanguages_index() As Integer()
        Dim retval(0), rc, rc2 As Integer
        For rc = 0 To UBound(lang.standardlanguages)
            ReDim Preserve retval(retval.Length)
            retval(retval.Length - 2) = lang.standardlanguages()(rc)
        Next
        For rc2 = 0 To UBound(lang.optionallanguages)
            If (config.service.distriblang And CLng(2 ^ rc2)) Then
                ReDim Preserve retval(retval.Length)
                retval(retval.Length - 2) = lang.optionallanguages()(rc2)
            End If
        Next

        ReDim Preserve retval(retval.Length - 2)
        Return retval

    End Function

    Public Function dialogsmulti(ByVal ParamArray dialogsitems() As Integer) As String
        Dim return1 As String = ""
        For loopc As Integer = LBound(dialogsitems) To UBound(dialogsitems)
            return1 &= lang.dialogs(dialogsitems(loopc))
        Next
        Return return1

    End Function

    Public Function dialogsnext(ByVal dialogsitem As Integer, ByVal noofnextitems As Integer) As String
        Dim return1 As String = ""
        For loopc As Integer = 0 To noofnextitems
            return1 &= lang.dialogs(dialogsitem + loopc)
        Next
        Return return1
    End Function

    Public Function keyrefsmuli(ByVal ParamArray keyrefitems() As Integer) As String
        Dim item1 As String = ""
        Dim loops As Integer

        ' Join together the indicated items
        For loops = LBound(keyrefitems) To UBound(keyrefitems)
            item1 &= lang.keyrefs(keyrefitems(loops)) & ","
        Next
        ' if not 4 items, create empty pads to ensure the proper formatting
        If loops < 4 Then
            For loops = loops To 3
                item1 &= ","
            Next
        End If
        ' remove the trailing comma
        item1 = item1.Substring(0, item1.Length - 1)
        Return item1


    End Function

    Public Function valuesinenglish(ByVal valindex As Integer, Optional ByVal uppercase As Boolean = False) As String
        Dim retval As String = ""
        If valindex = 0 Then retval = "off" _
        Else If valindex = 1 Then retval = "on" _
        Else If valindex = 2 Then retval = "no" _
        Else If valindex = 3 Then retval = "yes"
        If uppercase Then retval = retval.ToUpper
        Return retval

    End Function

End Structure
