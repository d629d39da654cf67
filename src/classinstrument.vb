''' <summary>
''' Keeps the instrument's identity, options and software and hardware version data, stores them as
''' lookup/value rows of an "information" table in a local database, and copies the model and serial
''' number into the registry. load and save each open the database, step through the keys in a fixed
''' order while every step succeeds, call the modlist routines while the connection is still open,
''' update the registry and then close. Much of the code works through the shared instrument,
''' config, tec, SQL and scales objects rather than Me, so setupusepeltier and setupwavelenspecific
''' depend on the model that load has already read. classsoftware and classInformation.CollectData
''' build version strings from the running assembly's name and version numbers.
''' </summary>
Public Class classsoftware
    Public appcode As String
    Public apprevno As Byte
    Public bioscode As String
    Public biosrevno As Byte
    Public Sub New()
        Dim v As System.Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim t As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
        appcode = t & "-" & CStr(v.Major.ToString("00"))
        apprevno = v.Revision
        bioscode = "22-676-00"
        biosrevno = 0
    End Sub
End Class

''' <summary>
''' Holds one instrument's settings in public fields; load fills them from the database and save
''' writes them back, and both stop at the first failed step.
''' </summary>
Public Class classinstrument
    Public serialno As String
    Public model As String
    Public maxresol As Byte
    ''' <summary>
    ''' Each of these defaults is the value used until load reads a stored one; for the later keys
    ''' it is also the value load inserts when the key is missing.
    ''' </summary>
    Public cfrenabled As Byte = 1
    Public disabledkeypad As Byte
    Public peltieraccuracylimit As Single = 0.24
    Public ftdiprintserialno As String = "-"
    Public ftdicomserialno As String = "-"
    Public ftdirfmserialno As String = "-"
    Public ftdirfidserialno As String = "-"
    Public usepeltier As Byte = 0
    Public modlist As String = "none"      'used to track the models that are reported as compatible by the instrument
    Public softwareinfo As New classInformation
    Public special_jaldevan As Boolean = False
    Public wavecorrmethod850 As Byte = 0
    Public wavecorrspantemp As Double = 20
    Public wavecorrconsttemp As Double = 0.0052
    Public rfidmod As Byte = 0 '0 = norm, 500URT hardware mod

    ''' <summary>
    ''' Reads the shared instrument's model rather than Me.model; four model codes give 589 and
    ''' every other model, including an empty one, gives 850.
    ''' </summary>
    Public Function wavelength() As Integer
        If {"ADP430", "ADP450", "ADS435", "ADS455"}.Contains(instrument.model) Then Return 589 Else Return 850
    End Function

    Public Function software(ByVal full As Boolean, ByVal revision As Boolean, ByVal release As Boolean) As String
        Dim v As System.Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim t As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
        If release Then
            Return t & "-" & v.Major.ToString("00") & " Rev. " & Chr(v.Minor + 65) & "." & v.Revision.ToString
        ElseIf revision Then
            Return t & "-" & v.Major.ToString("00") & " Rev. " & Chr(v.Minor + 65)
        Else
            Return t & "-" & v.Major.ToString("00")
        End If
    End Function

    ''' <summary>
    ''' Sets maxresol to 2 whatever was stored, so the value load reads for maxresol is replaced
    ''' when load calls this near its end.
    ''' </summary>
    Public Function setupmaxresol() As Byte
        maxresol = 2
    End Function

    ''' <summary>
    ''' Models outside both lists keep their current usepeltier value, so a value loaded from the
    ''' database decides for unlisted models.
    ''' </summary>
    Public Sub setupusepeltier()
        Dim retry As Boolean
        If {"ADP430", "ADS435", "ADS438"}.Contains(model) Then
            usepeltier = 0
        ElseIf {"ADP450", "ADS455", "ADS458"}.Contains(model) Then
            usepeltier = 1
        End If
        ' Without a peltier, controlled temperature mode cannot be kept, so the mode is switched
        ' to external and saved, and a running TEC controller is switched off.
        If usepeltier = 0& And config.temp.mode = classsystemsettings.classtemp.modes.controlledtemp Then
            config.temp.mode = classsystemsettings.classtemp.modes.external
            config.temp.save(True)
            If tec.teccontrol.running Then switchpeltier(False, True)
        ElseIf usepeltier = 1 Then
            If Not tec.teccontrol.running Then
                ' Repeats TEC setup for as long as the dialog returns 8; any other result leaves
                ' the loop with the controller not started.
                Do
                    retry = False
                    If tec.teccontrol.setup Then
                        tec.teccontrol.start()
                    Else
                        If msgpopup.showdialog("System Message", "Unable to communicate with TEC.", ",,Ignore,Retry", 3, False, False, False, False, False, False, False) = 8 Then retry = True
                    End If
                Loop While retry
            End If
            ' Once the TEC is set up, an external mode is switched to controlled temperature and
            ' saved before startstoppeltier runs, so that call sees the new mode.
            If config.temp.mode = classsystemsettings.classtemp.modes.external Then
                config.temp.mode = classsystemsettings.classtemp.modes.controlledtemp
                config.temp.save(True)
            End If
            startstoppeltier()
        End If
    End Sub

    Public Sub setupwavelenspecific()
        ' The scale is updated only when findindex returns an index above zero, so a result of
        ' zero or below leaves every scale unchanged.
        Dim x As Integer = scales.findindex("iss (°z)", True)
        If x > 0 Then
            If instrument.wavelength = 589 Then
                scales.items(x).consts(1) = 2.888!
            Else
                scales.items(x).consts(1) = 6.234112!    'calibrated value from wavecal
            End If
            scales.items(x).save()
        End If
    End Sub

    ''' <summary>
    ''' maxresol 0 gives one decimal place, 1 gives two and any other value gives three; with
    ''' "0.000", 12.3456 is shown as 12.346.
    ''' </summary>
    Public Function returnmaxresolformat() As String
        If maxresol = 0 Then
            Return "0.0"
        ElseIf maxresol = 1 Then
            Return "0.00"
        Else
            Return "0.000"
        End If
    End Function

    ''' <summary>
    ''' Resets the identity to fixed defaults and writes them straight to the database through save.
    ''' </summary>
    Public Sub initialise()
        serialno = "PA00000"
        model = "ADP430"
        maxresol = 2
        cfrenabled = 1
        disabledkeypad = 0
        usepeltier = 0
        modlist = "none"
        setupmaxresol()
        save()
    End Sub

    ''' <summary>
    ''' Returns the last step's result; each read runs only if all earlier steps succeeded, so one
    ''' failure leaves the remaining fields at their current values.
    ''' </summary>
    Public Function load() As Integer
        Dim q As String = "", ok As Integer
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\instrument.sdf", "YOUR_DB_PASSWORD")

        ' The first five keys must already exist; a missing one ends the chain without inserting
        ' anything.
        ok = SQL.Get_Text_Generic("value", "information", "lookup='serialno'", q)
        If ok Then instrument.serialno = q
        If ok Then ok = SQL.Get_Text_Generic("value", "information", "lookup='model'", q)
        If ok Then instrument.model = q
        If ok Then ok = SQL.Get_Text_Generic("value", "information", "lookup='maxresol'", q)
        If ok Then instrument.maxresol = Convert.ToByte(q)
        If ok Then ok = SQL.Get_Text_Generic("value", "information", "lookup='cfrenabled'", q)
        If ok Then instrument.cfrenabled = Convert.ToByte(q)
        If ok Then ok = SQL.Get_Text_Generic("value", "information", "lookup='disabledkeypad'", q)
        If ok Then instrument.disabledkeypad = Convert.ToByte(q)
        ' From here on, a missing key is inserted with the field's current value and the insert
        ' result carries the chain on, so an older database gains the keys on its first load.
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='ftdiprintserialno'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'ftdiprintserialno','" & ftdiprintserialno.Replace("'", "''") & "'")
            Else
                instrument.ftdiprintserialno = q
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='ftdicomserialno'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'ftdicomserialno','" & ftdicomserialno.Replace("'", "''") & "'")
            Else
                instrument.ftdicomserialno = q
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='ftdirfmserialno'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'ftdirfmserialno','" & ftdirfmserialno.Replace("'", "''") & "'")
            Else
                instrument.ftdirfmserialno = q
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='tec_setA'", q)
            If Not ok Then
                ' Each TEC set is kept as five comma-separated values in one row, in the order
                ' diffToSet, diffFromSet, slopeToSet, slopeFromSet, slopeqty.
                q = tec.setA_diffToSet.ToString & "," & tec.setA_diffFromSet.ToString & "," &
                    tec.setA_slopeToSet.ToString & "," & tec.setA_slopeFromSet.ToString & "," &
                    tec.setA_slopeqty.ToString
                ok = SQL.Add_To_Table("information", "lookup,value", "'tec_setA','" & q & "'")
            Else
                ' A short or unparsable row is ignored, but any fields parsed before the failing
                ' item keep their new values; "1.5,0.5,x,0.1,10" updates only the first two.
                Try
                    Dim q1() As String = q.Split(","c)
                    tec.setA_diffToSet = Convert.ToSingle(q1(0))
                    tec.setA_diffFromSet = Convert.ToSingle(q1(1))
                    tec.setA_slopeToSet = Convert.ToSingle(q1(2))
                    tec.setA_slopeFromSet = Convert.ToSingle(q1(3))
                    tec.setA_slopeqty = Convert.ToInt16(q1(4))
                Catch ex As Exception
                End Try
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='tec_setB'", q)
            If Not ok Then
                q = tec.setB_diffToSet.ToString & "," & tec.setB_diffFromSet.ToString & "," &
                    tec.setB_slopeToSet.ToString & "," & tec.setB_slopeFromSet.ToString & "," &
                    tec.setB_slopeqty.ToString
                ok = SQL.Add_To_Table("information", "lookup,value", "'tec_setB','" & q & "'")
            Else
                Try
                    Dim q1() As String = q.Split(","c)
                    tec.setB_diffToSet = Convert.ToSingle(q1(0))
                    tec.setB_diffFromSet = Convert.ToSingle(q1(1))
                    tec.setB_slopeToSet = Convert.ToSingle(q1(2))
                    tec.setB_slopeFromSet = Convert.ToSingle(q1(3))
                    tec.setB_slopeqty = Convert.ToInt16(q1(4))
                Catch ex As Exception
                End Try
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='tec_setC'", q)
            If Not ok Then
                q = tec.setC_diffToSet.ToString & "," & tec.setC_diffFromSet.ToString & "," &
                    tec.setC_slopeToSet.ToString & "," & tec.setC_slopeFromSet.ToString & "," &
                    tec.setC_slopeqty.ToString
                ok = SQL.Add_To_Table("information", "lookup,value", "'tec_setC','" & q & "'")
            Else
                Try
                    Dim q1() As String = q.Split(","c)
                    tec.setC_diffToSet = Convert.ToSingle(q1(0))
                    tec.setC_diffFromSet = Convert.ToSingle(q1(1))
                    tec.setC_slopeToSet = Convert.ToSingle(q1(2))
                    tec.setC_slopeFromSet = Convert.ToSingle(q1(3))
                    tec.setC_slopeqty = Convert.ToInt16(q1(4))
                Catch ex As Exception
                End Try
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='usepeltier'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'usepeltier','" & CStr(usepeltier) & "'")
            Else
                instrument.usepeltier = Convert.ToByte(q)
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='special_jaldevan'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'special_jaldevan','" & special_jaldevan.ToString & "'")
            Else
                ' Convert.ToBoolean accepts "True" or "False", matching the Boolean.ToString text
                ' written when the key is inserted.
                instrument.special_jaldevan = Convert.ToBoolean(q)
            End If
        End If

        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='wavecorrspantemp'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'wavecorrspantemp','" & wavecorrspantemp.ToString & "'")
            Else
                instrument.wavecorrspantemp = Convert.ToDouble(q)
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='wavecorrconsttemp'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'wavecorrconsttemp','" & wavecorrconsttemp.ToString & "'")
            Else
                instrument.wavecorrconsttemp = Convert.ToDouble(q)
            End If
        End If
        If ok Then
            ok = SQL.Get_Text_Generic("value", "information", "lookup='wavecorrmethod850'", q)
            If Not ok Then
                ok = SQL.Add_To_Table("information", "lookup,value", "'wavecorrmethod850','" & wavecorrmethod850.ToString & "'")
            Else
                instrument.wavecorrmethod850 = Convert.ToByte(q)
            End If
        End If
        ' Runs even after an earlier failure, so rfidmod can be loaded when ok is already False.
        config.Load_Config_Item("information", "rfidmod", rfidmod, rfidmod)
        ' Needs the database opened at the start of this method, since modlist_load does not open
        ' it.
        If ok Then ok = modlist_load()

        setupmaxresol()
        ' Registry entries are refreshed and the database closed whatever ok is.
        UpdateRegistryEntries()
        SQL.DB_Open(False, "", "")
        Return ok
    End Function

    ''' <summary>
    ''' Writes each field to an existing row in the same order as load, stopping at the first failed
    ''' write; only modlist_save adds rows that are missing.
    ''' </summary>
    Public Function save() As Integer
        Dim q As String = "", q1 As String, ok As Integer
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\instrument.sdf", "YOUR_DB_PASSWORD")

        ' Text values are wrapped in single quotes with embedded quotes doubled, while numeric
        ' values are written without quotes.
        ok = SQL.Set_Text_Generic("value", "information", "lookup='serialno'", q1 & "'" & serialno.Replace("'", "''") & "'")
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='model'", q1 & "'" & model.Replace("'", "''") & "'")
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='maxresol'", q1 & maxresol.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='cfrenabled'", q1 & cfrenabled.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='disabledkeypad'", q1 & disabledkeypad.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='ftdiprintserialno'", q1 & "'" & ftdiprintserialno.ToString.Replace("'", "''") & "'")
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='ftdicomserialno'", q1 & "'" & ftdicomserialno.ToString.Replace("'", "''") & "'")
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='ftdirfmserialno'", q1 & "'" & ftdirfmserialno.ToString.Replace("'", "''") & "'")
        ' Rebuilds each TEC set in the same five-value, comma-separated form that load splits.
        q1 = tec.setA_diffToSet.ToString & "," & tec.setA_diffFromSet.ToString & "," &
            tec.setA_slopeToSet.ToString & "," & tec.setA_slopeFromSet.ToString & "," &
            tec.setA_slopeqty.ToString
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='tec_setA'", q & "'" & q1 & "'")

        q1 = tec.setB_diffToSet.ToString & "," & tec.setB_diffFromSet.ToString & "," &
            tec.setB_slopeToSet.ToString & "," & tec.setB_slopeFromSet.ToString & "," &
            tec.setB_slopeqty.ToString
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='tec_setB'", q & "'" & q1 & "'")

        q1 = tec.setC_diffToSet.ToString & "," & tec.setC_diffFromSet.ToString & "," &
            tec.setC_slopeToSet.ToString & "," & tec.setC_slopeFromSet.ToString & "," &
            tec.setC_slopeqty.ToString
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='tec_setC'", q & "'" & q1 & "'")
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='usepeltier'", q & "'" & usepeltier.ToString & "'")
        If ok Then ok = modlist_save()
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='wavecorrspantemp'", q & wavecorrspantemp.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='wavecorrconsttemp'", q & wavecorrconsttemp.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='wavecorrmethod850'", q & wavecorrmethod850.ToString)
        If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='rfidmod'", q & rfidmod.ToString)

        UpdateRegistryEntries()
        SQL.DB_Open(False, "", "")
        Return ok
    End Function

    ''' <summary>
    ''' Opens the given database file and compares its stored model and serial number with this
    ''' instrument's, checking only those asked for; a missing key counts as a mismatch and no
    ''' requested check gives True.
    ''' </summary>
    Public Function checkcompatibility(ByVal filename As String, ByVal password As String, ByVal keepopen As Boolean,
                                       ByVal sameserialno As Boolean, ByVal samemodel As Boolean) As Boolean
        Dim ok As Boolean = True, q As String = ""
        SQL.DB_Open(True, filename, password)
        If samemodel Then
            If SQL.Get_Text_Generic("value", "information", "lookup='model'", q) Then
                If q <> instrument.model Then ok = False
            Else
                ok = False
            End If
        End If
        If sameserialno Then
            If SQL.Get_Text_Generic("value", "information", "lookup='serialno'", q) Then
                If q <> serialno Then ok = False
            Else
                ok = False
            End If
        End If
        ' With keepopen the connection stays open for the caller to read from, and the caller must
        ' close it.
        If Not keepopen Then SQL.DB_Open(False, "", "")
        Return ok
    End Function

    ''' <summary>
    ''' Writes the Ident key values only when they differ; model "M" with serial "S" gives Name
    ''' "M[S]" and SerialNos "S".
    ''' </summary>
    Public Sub UpdateRegistryEntries()
        Dim rk As Microsoft.Win32.RegistryKey
        rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident", True)
        Dim tvalue As String = rk.GetValue("Name", "")
        If tvalue <> instrument.model & "[" & instrument.serialno & "]" Then rk.SetValue("Name", instrument.model & "[" & instrument.serialno & "]")
        tvalue = rk.GetValue("SerialNos", "")
        If tvalue <> instrument.serialno Then rk.SetValue("SerialNos", instrument.serialno)
        rk.Close()
    End Sub

    Public Function modlist_load() As Boolean
        'Retrieve list of compatible units from the instrument's config
        'sets the modlist so other routines can check if this instrument can do what they specify
        Dim ok As Integer = 0, q As String = ""
        Dim versionno As Integer = 0

        ' modlist_count is both the number of modlist_N rows and the marker of the newer format; a
        ' missing count is inserted as 0 and handled as the older format.
        ok = SQL.Get_Text_Generic("value", "information", "lookup='modlist_count'", q)
        If Not ok Then
            ok = SQL.Add_To_Table("information", "lookup,value", "'modlist_count','" & CStr(versionno) & "'")
        Else
            versionno = CInt(q)
        End If

        If versionno > 0 Then
            Dim y As Integer = 0
            instrument.modlist = ""
            ' Joins modlist_0 to modlist_{count-1} with tabs; with a count of 2 and rows "A" and
            ' "B" the list is "A" tab "B", and a failed read stops further reads but keeps the
            ' part already built.
            For y = 0 To versionno - 1
                If ok Then
                    ok = SQL.Get_Text_Generic("value", "information", "lookup='modlist_" & y.ToString & "'", q)
                    If ok Then instrument.modlist &= q & vbTab
                End If
            Next
            instrument.modlist = instrument.modlist.TrimEnd(vbTab)
        Else
            'old version , do not have compatible list for certain wavelengths
            instrument.modlist = "none"
        End If
        Return ok
    End Function

    Public Function modlist_save() As Boolean
        Dim ok As Integer = 0, versionno As Integer = 0
        Dim q As String

        ' A list of "none" gives a count of 0; otherwise the count is the number of tab-separated
        ' entries.
        Dim modliststr() As String = modlist.Split(vbTab)
        If modliststr.Length > 0 Then
            If modliststr(0) <> "none" Then
                versionno = modliststr.Count
            End If
        End If
        ' The same count is used by modlist_load; rows with higher numbers left from an earlier
        ' longer list stay in the table but are not read.
        ok = SQL.Set_Text_Generic("value", "information", "lookup='modlist_count'", q & "'" & versionno.ToString & "'")

        If versionno > 0 Then
            For y = 0 To versionno - 1
                If ok Then ok = SQL.Set_Text_Generic("value", "information", "lookup='modlist_" & y.ToString & "'", q & "'" & modliststr(y).Replace("'", "''") & "'")
                ' Inserts the row when updating it failed; when the count write failed, each entry
                ' skips the update and goes straight to an insert attempt.
                If ok = False Then ok = SQL.Add_To_Table("information", "lookup,value", "'modlist_" & y.ToString & "','" & modliststr(y).Replace("'", "''") & "'")
            Next
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Returns whether the model is an Automatic Digital Polarimeter or not, assumes at least 3 chars for model id
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function isADP() As Boolean
        Try
            ' A model shorter than three characters, or Nothing, makes Substring throw, and that
            ' is returned as False.
            isADP = (model.Substring(0, 3) = "ADP")
        Catch ex As Exception
            isADP = False
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the model is an Automatic Digital Saccharimeter or not, assumes at least 3 chars for model id
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function isADS() As Boolean
        Try
            isADS = (model.Substring(0, 3) = "ADS")
        Catch ex As Exception
            isADS = False
        End Try
    End Function

    ''' <summary>
    ''' The processor board code depends on the polarimeter port name and, for COM2, on the SOM type
    ''' and then rfidmod; any other port gives "Unknown".
    ''' </summary>
    Public Function ReturnProcessorPCBCode() As String
        If ComPol.PortName = "COM3" Then 'wire attempt of TX53 processor to polarimeter
            Return "61-A42"
        ElseIf ComPol.PortName = "COM2" Then 'rfid polarimeter
            If ReturnSOMType() = SOMTypes.tx53 Then
                Return "61-A68"
            Else
                If instrument.rfidmod = 0 Then
                    Return "61-A42"
                Else
                    Return "61-A68"
                End If
            End If
        Else
            Return "Unknown"
        End If
    End Function

    ''' <summary>
    ''' Holds code and version data for each component; the "??-???" placeholders stay until
    ''' CollectData replaces them.
    ''' </summary>
    Public Class classInformation
        Public application As New classData("??-???", 0, 0, 0)
        Public hardware As New classData("??-???", 0, 0, 0)
        Public keypad As New classData("??-???", 0, 0, 0)
        Public polarimeter As New classData("??-???", 0, 0, 0)
        Public tecboard As New classData("??-???", 0, 0, 0)
        Public platform As New classData("??-???", 0, 0, 0)     'TX53 or ST-UL

        ''' <summary>
        ''' A version, revision or release of -1 means the part is absent and is left out of the
        ''' text.
        ''' </summary>
        Public Class classData
            Public code As String = CStr(-1)
            Public version As Integer = -1
            Public revision As Integer = -1
            Public release As Integer = -1
            Public Sub New()

            End Sub

            Public Sub New(ByVal _code As String, ByVal _version As Integer)
                code = _code : version = _version : revision = -1 : release = -1
            End Sub

            Public Sub New(ByVal _code As String, ByVal _version As Integer, ByVal _revision As Integer)
                code = _code : version = _version : revision = _revision : release = -1
            End Sub

            Public Sub New(ByVal _code As String, ByVal _version As Integer, ByVal _revision As Integer, ByVal _release As Integer)
                code = _code : version = _version : revision = _revision : release = _release
            End Sub

            ''' <summary>
            ''' Version 3 with code "22-672" gives "22-672-03"; version -1 gives the code alone.
            ''' </summary>
            Public Function outputcodever() As String
                If version > -1 Then Return code & "-" & version.ToString("00") Else Return code
            End Function

            Public Function outputrev() As String
                ' The revision becomes a letter, so revision 1 with release 4 gives "B.4" and with
                ' release -1 gives "B".
                If release > -1 Then Return Chr(revision + 65) & "." & release.ToString Else Return Chr(revision + 65)
            End Function

            Public Function output24col() As String
                ' outputrev is reached only when a revision is set, so a revision of -1 adds no
                ' letter.
                If revision > -1 Then
                    Return outputcodever() & " " & outputrev()
                Else
                    Return outputcodever()
                End If
            End Function

        End Class

        Public Sub CollectData()
            Dim tc As String = "", t As String
            Dim v As System.Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
            t = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            application = New classData(t, v.Major, v.Minor, v.Revision)
            Dim p1, p2, p3 As Integer
            ' The three numbers are reset before each of Version, KeyBuild and OSBuild so that
            ' numbers from the previous component do not carry over.
            p1 = 0 : p2 = 0 : p3 = 0
            Version(p1, p2, p3)

            If ReturnSOMType() = SOMTypes.tx53 Then
                hardware = New classData("22-622", p1, p2, p3)
            ElseIf ReturnSOMType() = SOMTypes.txul Then
                hardware = New classData("22-620", p1, p2, p3)
            Else
                hardware = New classData("22-674", p1, p2, p3)
            End If

            p1 = 0 : p2 = 0 : p3 = 0
            KeyBuild(p1, p2, p3)
            keypad = New classData("22-672", p1, p2, p3)

            ' tecboard is refilled only when the instrument uses a peltier; otherwise it keeps its
            ' earlier value or its placeholder.
            If instrument.usepeltier Then
                p1 = 0 : p2 = 0
                ' The code is the first six characters of PsuVer; a shorter or empty PsuVer gives
                ' the code "error".
                If tec.PsuVer <> "" AndAlso tec.PsuVer.Length >= 6 Then
                    tc = tec.PsuVer.Substring(0, 6)
                Else
                    tc = "error"
                End If
                Try
                    ' Reads two-digit fields at fixed positions, so "xxxxxx-02-01" gives version 2
                    ' and revision 1; a failed read leaves the remaining numbers at zero and the
                    ' record's release at -1.
                    p1 = CInt(tec.PsuVer.Substring(7, 2)) 'Version
                    p2 = CInt(tec.PsuVer.Substring(10, 2)) 'Revision
                Catch ex As Exception
                End Try
                tecboard = New classData(tc, p1, p2)
            End If

            If ReturnSOMType() = SOMTypes.tx53 Then
                tc = "22-635"
            ElseIf ReturnSOMType() = SOMTypes.txul Then
                tc = "22-636"
            Else
                tc = "22-671"
            End If

            p1 = 0 : p2 = 0 : p3 = 0
            OSBuild(p1, p2, p3)
            platform = New classData(tc, p1, p2, p3)
        End Sub

    End Class
End Class

''' <summary>
''' Describes one menu entry by name, value text and an integer flags field; setup fills all three
''' and copy takes all three from another item.
''' </summary>
Public Structure structuremenuitem
    Dim name As String
    Dim value As String
    Dim flags As Integer
    ''' <summary>
    ''' newflags defaults to 0 and newvalue to an empty string, so setup with only a name clears any
    ''' earlier flags and value.
    ''' </summary>
    Public Sub setup(ByRef newname As String, Optional ByRef newflags As Integer = 0, Optional ByVal newvalue As String = "")
        name = newname
        flags = newflags
        value = newvalue
    End Sub
    Public Sub copy(ByRef source As structuremenuitem)
        name = source.name
        flags = source.flags
        value = source.value
    End Sub
End Structure
