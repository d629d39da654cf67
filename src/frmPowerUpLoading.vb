' Drives the instrument's power-up sequence behind a splash form. Load opens the pol serial port,
' shows the assembly name and version, starts a stopwatch and enables timerProgress. Each
' timerProgress tick then runs one numbered step and advances the shared progress counter:
' settings, language, hardware and TEC setup, calibration, database tables, users, registry, and
' finally closing the form with DialogResult OK. The key handlers act only while progress is 2 or
' less. Holding F1 requests defaults, which at step 10 offers a USB or FTP memory restore or the
' service defaults menu; Left requests backup/restore at step 2. timerSpinner animates a spinner
' and fills the progress bar from the stopwatch.
Imports System.IO.Ports
Imports System.Linq

Public Class frmPowerUpLoading


    ''' <summary>
    ''' Set while F1 is held down. KeyDown sets it only while progress is 2 or less, and KeyUp
    ''' clears it.
    ''' </summary>
    Dim defaultkeypressed As Boolean = False
    ''' <summary>
    ''' Set by Left during steps 0 to 2. If it is still set when step 2 runs, the backup/restore
    ''' settings routine is called before the instrument settings load.
    ''' </summary>
    Dim backuprestorepressed As Boolean = False
    ''' <summary>
    ''' Created once when the form is built and reused by every spinner tick to draw straight onto
    ''' the form.
    ''' </summary>
    Dim gfrm As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Timed from Load onward; the spinner tick turns its elapsed time into the progress bar value.
    ''' </summary>
    Dim swstarted As New Stopwatch
    Dim appinfo As String = ""
    ''' <summary>
    ''' Index of the next step that timerProgress will run; the key handlers also read it to accept
    ''' requests only early on.
    ''' </summary>
    Dim progress As Integer = 0

    ''' <summary>
    ''' Runs one step per tick, so the form can repaint and take key presses between steps. The
    ''' timer is off while a step runs, so a long step or a modal dialog cannot let the next tick
    ''' start the following step early.
    ''' </summary>
    Private Sub timerProgress_Tick_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerProgress.Tick
        ' Static, so it keeps its value across ticks. It records that F1 was held when step 3 ran,
        ' and step 10 needs this together with the key still being held.
        Static appdatastreamloaded As Boolean = False
        timerProgress.Enabled = False
        Select Case progress
            Case 0
                'this must be first
                globals.config.service.load(False, True)
                'switch pol off antifreeze
                polsensor.switchpoloff()
            Case 1
                'read language before anything else, so may display error messages
                globals.lang.loadavailable(False)
                globals.lang.loadlanguage("ENGLISH")
            Case 2
                If backuprestorepressed Then
                    ' The stopwatch is paused around the backup/restore routine so time spent
                    ' there does not push the progress bar forward.
                    swstarted.Stop()
                    globals.backuprestoresettings()
                    swstarted.Start()
                End If
                'load hard settings
                globals.instrument.load()
                'tec pid settings
                tec.tempconsts.load()
                ' &HFF sets all eight bits. setupregistry later treats any nonzero value as True
                ' when it picks the account name.
                globals.instrument.cfrenabled = &HFF 'Bitmask 11111111, all on by default

                globals.maintenance.load(0L, False)
                'load frequencies only after loading default
                globals.maintenance.serviceinspection.load_recommendedfrequency()

                ' With a peltier fitted, setup is retried for as long as the dialog returns 8 (the
                ' Retry option); any other answer carries on without starting TEC control.
                If globals.instrument.usepeltier Then
                    Dim retry As Boolean
                    Do
                        retry = False
                        If tec.teccontrol.setup() Then
                            Call tec.teccontrol.start()
                        Else
                            Dim ret As Integer = msgpopup.showdialog("System Message", "Unable to communicate with TEC.", ",,Ignore,Retry", 3, False, False, False, False, False, False, False)
                            If ret = 8 Then
                                retry = True
                            End If
                        End If
                    Loop While retry = True
                End If
            Case 3
                ' F1 must already be held here, at step 3, for the default dialog at step 10 to
                ' appear.
                If defaultkeypressed Then
                    appdatastreamloaded = True
                End If
                'calibration
                optics.calib.load()
            Case 4
                'load processing method
                globals.methods.loadfromdatabase()
            Case 5
                'load viscidity tables
                globals.scales.loadfromdatabase()
            Case 6

                globals.tcs.loadfromdatabase()
            Case 7
                'now load all config data
                globals.config.loadfromdatabase()
                'if an updated result.xml record exists in database, store it into the results
                optics.result.updatedatabaseifrequired()
            Case 8
                'load user details
                globals.users.loadfromdatabase()
                userauthenticator.createpasswordcache()

            Case 9
                'select method based on users method number
                'need to do after loading all setup details in case scale etc effect settings
                globals.methods.initselectedmethod()

                'to get this initialised as we may upgrade from a previous xml file
                setupzerospanmethods()

                Call setupregistry()
                createpeltiericons()
            Case 10
                ' Both flags must be set: F1 was down at step 3 and has not been released since,
                ' because KeyUp clears defaultkeypressed.
                If appdatastreamloaded And defaultkeypressed Then

                    ' A return of 4 goes to the memory restore choice; any other answer opens the
                    ' service defaults menu at level 3.
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(481, 5), lang.keyrefsmuli(1, 0, 42, 43), 3, True, False, False, False, False, False, False) = 4 Then

                        restorememory()


                    Else
                        MenuServiceToolsDefault.deflevel = 3
                        MenuServiceToolsDefault.ShowDialog()
                    End If
                End If
            ' Setting DialogResult closes the form when it is shown modally; the spinner is
            ' stopped first so it stops drawing on the form.
            Case 11
                'stop spinner
                timerSpinner.Enabled = False
                'and close form
                Me.DialogResult = Windows.Forms.DialogResult.OK
        End Select
        ' Incremented after the step, so a key event handled between ticks sees the index of the
        ' step that will run next.
        progress = progress + 1

        timerProgress.Enabled = True

    End Sub

    ''' <summary>
    ''' Requests are only accepted while progress is 2 or less, that is before the step that checks
    ''' backuprestorepressed has run. F1 takes priority over Left.
    ''' </summary>
    Private Sub frmPowerUpLoading_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 And progress <= 2 Then
            defaultkeypressed = True
            ' F1 down also turns autopoweron off. KeyUp turns it back on when F1 is released.
            If progress < 10 Then
                labSoftwareData.Text = "Default Request - " + appinfo
                labSoftwareData.Refresh()
            End If
            globals.autopoweron = False

        Else
            If e.KeyCode = Keys.Left And progress <= 2 Then
                backuprestorepressed = True
                labSoftwareData.Text = "Backup/Restore Request - " + appinfo
                labSoftwareData.Refresh()

            End If
        End If

    End Sub
    ''' <summary>
    ''' Releasing a key cancels its request. Releasing F1 restores autopoweron and shows "Autopower
    ''' ON", whatever the current step is.
    ''' </summary>
    Private Sub frmPowerUpLoading_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.F1 And defaultkeypressed = True Then
            defaultkeypressed = False

            'prog received in splash screen loop
            labSoftwareData.Text = "Autopower ON - " + appinfo
            labSoftwareData.Refresh()
            globals.autopoweron = True

        Else
            If e.KeyCode = Keys.Left And backuprestorepressed = True Then
                'prog received in splash screen loop
                backuprestorepressed = False
                labSoftwareData.Text = "Backup/Restore Cancelled - " + appinfo
                labSoftwareData.Refresh()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Hides the cursor and prepares the display and the pol port before the step timer is enabled.
    ''' </summary>
    Private Sub frmPowerUpLoading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Windows.Forms.Cursor.Hide()
        Dim swapfileinfo() As String
        Dim assname As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName()
        Dim verinfo As String = assname.FullName
        ' FullName is split on commas; the first field is the assembly name and the second is its
        ' version part, so appinfo holds both.
        swapfileinfo = verinfo.ToString.Split(",")
        appinfo = "Application=" + swapfileinfo(0) + ", " + swapfileinfo(1)
        labSoftwareData.Text = appinfo


        swstarted.Reset()
        swstarted.Start()
        Dim ComPol As SerialPort = polsensor.ComPol
        ' The port is configured and opened only when it is not already open: no handshake, CRLF
        ' line ending and a 2000 ms read timeout. This happens before timerProgress is enabled, so
        ' the port is already open when step 0 switches the pol off.
        If ComPol.IsOpen = False Then
            'set FCTS OPENED Pol Com
            ComPol.Handshake = Handshake.None
            ComPol.NewLine = vbCrLf
            ComPol.ReadTimeout = 2000
            ComPol.Open()
        End If
        ' Only the local reference is cleared; the port stays open on polsensor.ComPol.
        ComPol = Nothing
        ' Called directly so the first spinner frame and bar value appear before the first timer
        ' tick.
        timerSpinner_Tick(sender, e)


        picLogo.Image = My.Resources.bm_poweruplogo


        timerProgress.Enabled = True
    End Sub

    ''' <summary>
    ''' Each tick sets the bar from elapsed time and draws the next 16x16 frame of a strip image at
    ''' a fixed spot on the form.
    ''' </summary>
    Private Sub timerSpinner_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerSpinner.Tick
        Static spincount As Integer = 0

        ' The value is the percentage of a 13-second span: 6500 ms gives 6500/1000/13*100 = 50,
        ' and after 13 s the value goes past 100.
        BsProgressBar.value = CSng(swstarted.ElapsedMilliseconds / 1000 / 13 * 100)
        ' Frame spincount is taken from x = 16*spincount of the strip, so frames 0 to 7 span x = 0
        ' to 112.
        Dim copyfrom As New Rectangle(16 * spincount, 0, 16, 16)
        Dim copyto As New Rectangle(56, 147, 16, 16)
        gfrm.DrawImage(My.Resources.bm_tinywhiteonblack, copyto, copyfrom, GraphicsUnit.Pixel)
        spincount = spincount + 1

        ' Wraps after frame 7, so eight frames cycle.
        If spincount > 7 Then spincount = 0


    End Sub

    ''' <summary>
    ''' Lets the user pick an instrument folder and then a backup on the USB disk, checks
    ''' compatibility and restores. The outer loop runs again only when a failure dialog returns 8.
    ''' </summary>
    Private Sub restorememoryfromusb()
        Dim success, needtoreenterpin, breakout, cancelled, databaseerror As Boolean
        Dim foldernr As Integer = Nothing
        ' Filled by restoreoptionsbackup with the backup names for the chosen folder.
        Dim mfilenames() As String = {""}

        Dim selectedfoldername As String

        needtoreenterpin = False
        selectedfoldername = ""

        success = True
        breakout = False
        cancelled = False
        Dim backupfoldernames() As String
        Dim actionidx As Integer

        Dim foldersdisk As String

        databaseerror = False

        Do
            databaseerror = False
            ' If no folders are returned, success is False, and the failure dialog is shown
            ' without any list.
            backupfoldernames = usbdisk.restoreoptionsinstr()
            If backupfoldernames.Length > 0 Then
                actionidx = 0
                ' Shows the folder list, then the backups of the chosen folder. Choosing the extra
                ' entry added at the end of the backup list leaves breakout False, so the folder
                ' list is shown again. Quitting either list ends the loop.
                Do

                    foldernr = 0

                    globals.alist.autolistfromarray(actionidx, globals.lang.dialogs(491), backupfoldernames, False)
                    If globals.alist.action = classalist.actionresult.selected Then
                        If usbdisk.restoreoptionsbackup(backupfoldernames(actionidx), mfilenames) Then
                            ' Grows the array by one to hold that extra entry. For example, three
                            ' backups occupy indices 0 to 2, and the entry goes at index 3.
                            ReDim Preserve mfilenames(mfilenames.Length)
                            mfilenames(mfilenames.Length - 1) = globals.lang.keyrefs(26)
                            globals.alist.autolistfromarray(foldernr, backupfoldernames(actionidx), mfilenames, False)
                            If globals.alist.action = classalist.actionresult.selected Then
                                If globals.alist.items(foldernr).ToString = globals.lang.keyrefs(26) Then
                                    breakout = False
                                Else
                                    breakout = True
                                End If
                            End If
                        End If
                    End If
                Loop Until breakout = True Or globals.alist.action = classalist.actionresult.quit
                ' Reached by choosing a real backup; a quit, or the extra entry, counts as
                ' cancelled and no message follows.
                If globals.alist.action = classalist.actionresult.selected And globals.alist.items(foldernr).ToString <> globals.lang.keyrefs(26) Then

                    '-------------------------------------------------------restorebackupfrom

                    foldersdisk = ""
                    usbdisk.singleusbdiskname(foldersdisk)
                    selectedfoldername = foldersdisk + "\" + backupfoldernames(actionidx) + "\Backups\" + mfilenames(foldernr) + "\"

                    ' The restore is only attempted when the folder passes the compatibility
                    ' check. Otherwise databaseerror selects the incompatible message instead of
                    ' the general failure message.
                    If usbdisk.clonefoldercompatible(selectedfoldername, True) Then
                        success = usbdisk.restorefromfolder(foldersdisk + "\" + backupfoldernames(actionidx) + "\Backups\" + mfilenames(foldernr))
                    Else
                        success = False
                        databaseerror = True
                    End If
                Else
                    cancelled = True
                End If

            Else
                success = False
            End If

            ' Cleared on every pass; only a failure dialog returning 8 sets it again to repeat the
            ' whole selection.
            needtoreenterpin = False
            If cancelled = False Then

                If success = True Then

                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(523), lang.keyrefsmuli(1), 2, False, False, False, False, False, False, False)

                    syslog.add(classsyslog.types.sysevent, "Memory restored from backup. (" & mfilenames(foldernr) & ")")
                Else
                    If databaseerror Then
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(524, 1), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8 Then
                            syslog.add(classsyslog.types.sysevent, "Memory restored failed. (not compatible, " & mfilenames(foldernr) & ")")
                            needtoreenterpin = True
                        End If
                    Else
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(526), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8 Then
                            syslog.add(classsyslog.types.sysevent, "Memory restored failed. (" & mfilenames(foldernr) & ")")
                            needtoreenterpin = True
                        End If
                    End If
                End If
            End If
        Loop While needtoreenterpin


    End Sub
    ''' <summary>
    ''' Restores from a backup folder under the fixed FTP user Backups path. The same success,
    ''' incompatible and failure messages are used as for USB, and the method loops again when a
    ''' failure dialog returns 8.
    ''' </summary>
    Private Sub restorememoryfromftp()
        Dim success, needtoreenterpin, mfolderexists, breakout, databaseerror As Boolean
        Dim foldernr As Integer = Nothing

        Dim selectedfoldername As String

        Do
        needtoreenterpin = False
        selectedfoldername = ""

        success = True
        mfolderexists = False
        breakout = False
        ' The variables are declared inside the loop, so each pass starts with an empty list that
        ' grows by one per subfolder found.
        Dim mfilenames(-1) As String
        Dim actionidx As Integer

        databaseerror = False

        Dim dinfo_folders As New System.IO.DirectoryInfo("\SDMemory\ADP400\User\Backups")

        If dinfo_folders.Exists Then
            Dim dinfos_inst As System.IO.DirectoryInfo() = dinfo_folders.GetDirectories()
            Dim dinfo_instr As System.IO.DirectoryInfo
            For Each dinfo_instr In dinfos_inst
                ReDim Preserve mfilenames(mfilenames.Count)
                mfilenames(mfilenames.Count - 1) = dinfo_instr.Name
            Next
        Else
            success = False
        End If
        If success Then
            globals.alist.autolistfromarray(foldernr, "Restore from FTP...", mfilenames, False)
            If globals.alist.action = classalist.actionresult.selected Then
                selectedfoldername = "\SDMemory\ADP400\User\Backups\" & mfilenames(foldernr)
            Else
                ' Cancelling the list sets breakout, which skips all result messages.
                breakout = True
            End If
        End If

        If success And globals.alist.action = classalist.actionresult.selected Then
            ' The path passed to the check and to the restore has a trailing backslash added.
            If usbdisk.clonefoldercompatible(selectedfoldername & "\", True) Then
                success = usbdisk.restorefromfolder(selectedfoldername & "\")
            Else
                success = False
                databaseerror = True
            End If
        Else
            breakout = True
        End If
        If breakout = False Then

            If success = True Then

                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(523), lang.keyrefsmuli(1), 2, False, False, False, False, False, False, False)

                syslog.add(classsyslog.types.sysevent, "Memory restored from backup. (" & selectedfoldername & ")")
            Else
                If databaseerror Then
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(524, 1), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8 Then
                        syslog.add(classsyslog.types.sysevent, "Memory restored failed. (not compatible, " & selectedfoldername & ")")
                        needtoreenterpin = True
                    End If
                Else
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(526), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8 Then
                        syslog.add(classsyslog.types.sysevent, "Memory restored failed. (" & selectedfoldername & ")")
                        needtoreenterpin = True
                    End If
                End If
            End If
        End If
        Loop While needtoreenterpin


    End Sub
    ''' <summary>
    ''' Offers the two restore sources; list index 0 is USB and any other selection is FTP.
    ''' </summary>
    Private Sub restorememory()
        Dim mfolders() As String = {"usb", "ftp"}
        Dim selecteditem As Integer = Nothing

        'can extend to save and load settings
        globals.alist.autolistfromarray(selecteditem, "Restore from...", mfolders, False)
        If globals.alist.action = classalist.actionresult.selected Then
            If globals.alist.curpos = 0 Then
                Call restorememoryfromusb()
            Else
                Call restorememoryfromftp()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Brings the registry settings to fixed values, writing a value only when the stored one
    ''' differs. FTP server changes are tracked in saveneeded, and any such change triggers the
    ''' account and service refresh near the end.
    ''' </summary>
    Private Sub setupregistry()
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim regvalue As String
        Dim saveneeded As Boolean = False

        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
        'force using activesync authenication
        regvalue = regkey.GetValue("UseAuthentication", "")
        If regvalue = "" OrElse CInt(regvalue) <> 1 Then
            regkey.SetValue("UseAuthentication", 1, Microsoft.Win32.RegistryValueKind.DWord)
            saveneeded = True
        End If

        'force activesync password request no anonymous only
        regvalue = regkey.GetValue("AllowAnonymous", "")
        If regvalue = "" OrElse CInt(regvalue) <> 0 Then
            regkey.SetValue("AllowAnonymous", 0, Microsoft.Win32.RegistryValueKind.DWord)
            saveneeded = True
        End If
        'force no upload
        regvalue = regkey.GetValue("AllowAnonymousUpload", "")
        If regvalue = "" OrElse CInt(regvalue) <> 0 Then
            regkey.SetValue("AllowAnonymousUpload", 0, Microsoft.Win32.RegistryValueKind.DWord)
            saveneeded = True
        End If
        'force base directory
        regvalue = regkey.GetValue("BaseDir", "")
        ' The stored value has no trailing backslash, so one is appended before comparing. For
        ' example, "\SDMemory\ADP400" plus "\" matches. The value written is the literal with its
        ' last character removed.
        If regvalue & "\" <> "\SDMemory\ADP400\" Then
            regkey.SetValue("BaseDir", "\SDMemory\ADP400\".Substring(0, "\SDMemory\ADP400\".Length - 1))
            saveneeded = True
        End If
        'force default directory to user
        regvalue = regkey.GetValue("DefaultDir", "")
        If regvalue & "\" <> "\SDMemory\ADP400\User\" Then
            regkey.SetValue("DefaultDir", "\SDMemory\ADP400\User\".Substring(0, "\SDMemory\ADP400\User\".Length - 1))
            saveneeded = True
        End If
        regkey.Close()

        'change key repeat from 40 to  0, make it a bit more responsive
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Keybd", True)
        regvalue = regkey.GetValue("RepeatRate", "")
        If regvalue <> "0" Then
            regkey.SetValue("RepeatRate", "0")
        End If
        regkey.Close()

        ' The time zone key and its binary block are written only on the txul SOM type.
        If ReturnSOMType() = SOMTypes.txul Then
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Time", True)

            regvalue = regkey.GetValue("TZID", "")
            If regvalue <> "1200" Then
                regkey.SetValue("TZID", 1200, Microsoft.Win32.RegistryValueKind.DWord)
            End If


            Dim timezoneinfo As Byte() = {&H0, &H0, &H0, &H0, &H47, &H0, &H4D, &H0, &H54, &H0, &H20, &H0, _
                &H53, &H0, &H74, &H0, &H61, &H0, &H6E, &H0, &H64, &H0, &H61, &H0, _
                &H72, &H0, &H64, &H0, &H20, &H0, &H54, &H0, &H69, &H0, &H6D, &H0, _
                &H65, &H0, &H0, &H0, &H37, &H0, &H30, &H0, &H0, &H0, &H6D, &H0, _
                &H65, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &HA, &H0, _
                &H0, &H0, &H5, &H0, &H2, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                &H0, &H0, &H0, &H0, &H47, &H0, &H4D, &H0, &H54, &H0, &H20, &H0, _
                &H44, &H0, &H61, &H0, &H79, &H0, &H6C, &H0, &H69, &H0, &H67, &H0, _
                &H68, &H0, &H74, &H0, &H20, &H0, &H54, &H0, &H69, &H0, &H6D, &H0, _
                &H65, &H0, &H0, &H0, &H36, &H0, &H39, &H0, &H0, &H0, &H6D, &H0, _
                &H65, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H3, &H0, _
                &H0, &H0, &H5, &H0, &H1, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                &HC4, &HFF, &HFF, &HFF}

            Dim curtzi As Byte() = {}
            curtzi = regkey.GetValue("TimeZoneInformation", curtzi)
            ' A length check runs first, then SequenceEqual compares byte by byte. The value is
            ' rewritten only when it differs.
            If curtzi.Length <> timezoneinfo.Length OrElse Not curtzi.SequenceEqual(timezoneinfo) Then
                regkey.SetValue("TimeZoneInformation", timezoneinfo, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            regkey.Close()
        End If

        ' AutoDST under Clock is cleared on both tx53 and txul; the Time Zones copy is cleared
        ' only on txul.
        If ReturnSOMType() = SOMTypes.tx53 Or ReturnSOMType() = SOMTypes.txul Then
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Clock", True)

            regvalue = regkey.GetValue("AutoDST", "")
            If regvalue <> "0" Then
                regkey.SetValue("AutoDST", 0, Microsoft.Win32.RegistryValueKind.DWord)
            End If

            regkey.Close()
            If ReturnSOMType() = SOMTypes.txul Then
                regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Time Zones", True)

                regvalue = regkey.GetValue("AutoDST", "")
                If regvalue <> "0" Then
                    regkey.SetValue("AutoDST", 0, Microsoft.Win32.RegistryValueKind.DWord)
                End If

                regkey.Close()
            End If
        End If

        ' Runs only when an FTP value was rewritten. It sets the NTLM password to the pin of
        ' users.member(2), then restarts the FTP service through SERVICES and waits for it to exit
        ' before marking the service setting enabled.
        If saveneeded Then

            ' cfrenabled is a bitmask, so any nonzero value selects the administrator account and
            ' zero selects supervisor.
            If globals.instrument.cfrenabled Then
                NTLMSetUserInfo("administrator", globals.users.member(2).pin)
            Else
                NTLMSetUserInfo("supervisor", globals.users.member(2).pin)
            End If

            Dim prg As Process
            prg = Process.Start("SERVICES", "REFRESH FTP0:")
            prg.WaitForExit()
            prg.Close()
            globals.config.service.activesyncenabled = 1
            globals.config.service.activesyncenableupdateregistry()

        End If

        ' The FPGA file name is checked on every start-up, regardless of SOM type or saveneeded.
        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident", True)
        regvalue = regkey.GetValue("FPGAFILENAME", "")
        If regvalue <> "\sdmemory\firmware\fpga.rbf" Then
            regkey.SetValue("FPGAFILENAME", "\sdmemory\firmware\fpga.rbf")

        End If
        regkey.Close()

    End Sub


End Class
