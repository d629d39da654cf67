' Tests of the screens as Mono runs them: each is shown, keyed and closed through its own handlers.
Imports System.Reflection
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Advanced

Public Class FormTests

    ''' <summary>
    ''' Calls a method by name through reflection, including non-public ones. If no method has that
    ''' name, GetMethod returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function Run(ByVal screen As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return screen.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(screen, args)
    End Function

    ' The menu rows of a shown screen as the display has them.
    Private Shared Function Rows(ByVal screen As Form) As String
        ' Copies a strip 150 pixels high, starting 60 pixels below the top of the client area,
        ' from the real screen. It returns the strip as Base64 text, so that two captures can be
        ' compared as strings and only drawing that actually reached the display counts.
        Using bm As New Bitmap(screen.ClientSize.Width, 150)
            Using gr As Graphics = Graphics.FromImage(bm)
                gr.CopyFromScreen(screen.PointToScreen(New Point(0, 60)), Point.Empty, bm.Size)
            End Using
            Using ms As New System.IO.MemoryStream
                bm.Save(ms, Imaging.ImageFormat.Bmp)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    ' A key as Mono's message loop hands it on: the focused control may take it as a dialog key first,
    ' otherwise its window gets it (and the form, with KeyPreview, its KeyDown/KeyUp).
    Private Shared Sub Key(ByVal screen As Form, ByVal msg As Integer, ByVal k As Keys)
        ' The key goes to the focused control, or to the form itself when nothing has focus.
        Dim target As Control = If(screen.ActiveControl, screen)
        ' &H100 and &H101 are the Windows key-down and key-up messages; the key code travels in
        ' wParam.
        Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(CInt(k)), IntPtr.Zero)
        ' A key that the control takes as a dialog key never reaches its window, just as in the
        ' message loop.
        If target.PreProcessControlMessage(m) = PreProcessControlState.MessageProcessed Then Return
        ' WndProc is protected, so it is reached through reflection.
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {m})
    End Sub

    Private Shared Sub LoadUsers()
        ' Lays fresh databases and loads English before the users, so that the screens have their
        ' captions and user list.
        LayDatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        users.loadfromdatabase()
    End Sub

    ' Main Menu opened twice: Down moves the highlight on the screen both times (Mono makes a closed
    ' dialog's window anew, so a Graphics taken once draws nowhere).
    <Fact>
    Public Sub MenuOpenedAgainRedrawsTheHighlight()
        LoadUsers()
        Dim moved As New List(Of Boolean)
        Using menu As New Menu_
            ' BeginInvoke defers the steps until Load has returned. The two expected entries show
            ' that the handler must run on each ShowDialog.
            AddHandler menu.Load, Sub() menu.BeginInvoke(New MethodInvoker(Sub()
                                                                              ' Lets pending painting finish before the first
                                                                              ' capture.
                                                                              Application.DoEvents()
                                                                              Dim before As String = Rows(menu)
                                                                              Run(menu, "picboxSoftC_MouseUp", Nothing, Nothing)
                                                                              moved.Add(Rows(menu) <> before)
                                                                              ' Soft key A is the only step here that ends each
                                                                              ' ShowDialog.
                                                                              Run(menu, "picboxSoftA_MouseUp", Nothing, Nothing)
                                                                          End Sub))
            menu.ShowDialog()
            menu.ShowDialog()
        End Using
        Assert.Equal({True, True}, moved.ToArray())
    End Sub

    ' Left held during power-up asks for Backup/Restore Settings (the progress bar must not take the
    ' arrow keys as dialog keys); the test leaves the screen (its timers stopped) before its steps touch the devices.
    <Fact>
    Public Sub LeftAtPowerUpRequestsBackupRestore()
        LayDatabases()
        Using sim As New DeviceSim()
            ' The hardware and the sensor's port are set up before the power-up screen is made, in
            ' the same order as in HomeTests.OnHome.
            Declare_RFM340_DLL.Initialise()
            Declare_RFM340_DLL.Hardware_Open()
            polsensor.AssignComPort()
            Dim label As String = ""
            Using powerup As New frmPowerUpLoading
                AddHandler powerup.Shown, Sub()
                                              Key(powerup, &H100, Keys.Left)
                                              ' The label is read while Left is still down, before
                                              ' the key-up is sent.
                                              label = powerup.Controls("labSoftwareData").Text
                                              Key(powerup, &H101, Keys.Left)
                                              For Each t As String In {"timerProgress", "timerSpinner"}
                                                  ' The timers are reached through their property
                                                  ' getters (get_…) and stopped, so the screen's own
                                                  ' steps do not go on to touch the devices.
                                                  CType(Run(powerup, "get_" & t), Timer).Enabled = False
                                              Next
                                              ' Setting DialogResult on a modal form closes it and
                                              ' returns from ShowDialog.
                                              powerup.DialogResult = DialogResult.Cancel
                                          End Sub
                powerup.ShowDialog()
            End Using
            Assert.StartsWith("Backup/Restore Request", label)
        End Using
    End Sub

    ' The user's contact page (User\Pictures) and report logo (User\Customisation), named by "\SDMemory\…" paths.
    <Fact>
    Public Sub UsersOwnContactPageAndReportLogo()
        LoadUsers()
        Dim pictures As String = AppFolder & "/User/Pictures", custom As String = AppFolder & "/User/Customisation"
        Try
            System.IO.Directory.CreateDirectory(pictures)
            System.IO.Directory.CreateDirectory(custom)
            ' The image is 480 pixels wide, so its width can be picked out among the images in the
            ' PDF.
            Using bm As New Bitmap(480, 190)
                bm.Save(pictures & "/contactinfo0.png", Imaging.ImageFormat.Png)
                bm.Save(custom & "/headerlogo.bmp", Imaging.ImageFormat.Bmp)
            End Using
            Using contact As New MenuHelpContact
                Run(contact, "MenuHelpContact_Load", contact, EventArgs.Empty)
                ' The field is read after Load and before Closing, while the screen still holds
                ' it.
                Dim shown As Boolean = contact.GetType().GetField("custombitmap", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(contact)
                Run(contact, "MenuHelpContact_Closing", contact, New ComponentModel.CancelEventArgs())
                Assert.True(shown)
            End Using
            ' The "\SDMemory\ADP400\…" path maps into AppFolder, as the next line shows: the file
            ' is opened from AppFolder/User/Exported/test/logo.pdf.
            Assert.True(pdfoutput.createsingle(New optics.classresult With {.lastzero = "", .lastspan = ""}, "\SDMemory\ADP400\User\Exported\test\", "logo.pdf"))
            Using doc As PdfDocument = PdfReader.Open(AppFolder & "/User/Exported/test/logo.pdf", PdfDocumentOpenMode.Import)
                Dim widths As New List(Of Integer)
                ' Collects the /Width of every image object on the first page; the logo's 480 must
                ' be among them.
                For Each ref As PdfReference In doc.Pages(0).Resources.Elements.GetDictionary("/XObject").Elements.Values
                    widths.Add(CType(ref.Value, PdfDictionary).Elements.GetInteger("/Width"))
                Next
                Assert.Contains(480, widths)
            End Using
        Finally
            System.IO.Directory.Delete(pictures, True)
            System.IO.Directory.Delete(custom, True)
            If System.IO.Directory.Exists(AppFolder & "/User/Exported/test") Then System.IO.Directory.Delete(AppFolder & "/User/Exported/test", True)
        End Try
    End Sub

    ' Saved results exported on one visit and cleared on the next: the list is empty afterwards.
    <Fact>
    Public Sub SavedResultsClearedAfterAnExport()
        LoadUsers()
        ' Two results, B1 and B2, are saved, so the export and the clearing each have more than
        ' one row to handle.
        instrument.model = "ADP450"
        For Each batch As String In {"B1", "B2"}
            optics.result.batch = batch
            optics.result.datenum = Now
            optics.result.savetodatabase()
        Next
        Dim filter As New classconfig.classlogoptions.classfilteroptions
        Dim visits As New List(Of Boolean)
        Try
            Using saved As New MenuDataSaved
                AddHandler saved.Load, Sub() saved.BeginInvoke(New MethodInvoker(Sub()
                                            Dim pic As PictureBox = saved.Controls("picExporting"), wait As PictureBox = saved.Controls("PictureBoxWait")
                                            If visits.Count = 0 Then
                                                visits.Add(optics.result.exporttocsv(pic, wait, "list.csv", "\SDMemory\ADP400\User\Exported\test\", filter))
                                            Else
                                                visits.Add(optics.result.clearfiltered(pic, wait, filter))
                                            End If
                                            saved.Close()
                                        End Sub))
                saved.ShowDialog()
                saved.ShowDialog()
            End Using
            Assert.Equal({True, True}, visits.ToArray())
            Assert.Equal(0L, MenuDataSaved.loadeditem.count(filter))
        Finally
            If System.IO.Directory.Exists(AppFolder & "/User/Exported/test") Then System.IO.Directory.Delete(AppFolder & "/User/Exported/test", True)
        End Try
    End Sub

    ' Saved results whose record ids have passed 32767 (ids grow as max+1): the screen still lists them.
    <Fact>
    Public Sub SavedResultsListedPastId32767()
        LoadUsers()
        instrument.model = "ADP450"
        Dim reading As New optics.classresult With {.batch = "B1", .datenum = Now}
        reading.savetodatabase()
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")
        ' 40000 is above 32767, the largest 16-bit signed value. DB_Open(False) then closes the
        ' database.
        SQL.SQL_Execute("UPDATE results SET i = 40000")
        SQL.DB_Open(False)
        Dim filter As classconfig.classlogoptions.classfilteroptions = config.savedresultsopts.filter
        ' The configured filter is swapped for a default one so that it cannot hide the row; it is
        ' restored in Finally.
        config.savedresultsopts.filter = New classconfig.classlogoptions.classfilteroptions
        Try
            Using saved As New MenuDataSaved
                ' Load and Closing are called directly, without showing the screen.
                Run(saved, "MenuDataSaved_Load", saved, EventArgs.Empty)
                Dim items As ListView.ListViewItemCollection = CType(Run(saved, "get_listviewItems"), ListView).Items
                Run(saved, "MenuDataSaved_Closing", saved, New ComponentModel.CancelEventArgs())
                ' The single item's Tag must hold the full id as a Long.
                Assert.Equal(40000L, Assert.Single(items.Cast(Of ListViewItem)()).Tag)
            End Using
        Finally
            config.savedresultsopts.filter = filter
            ' Lays results.sdf afresh, so later tests do not see the id set here.
            LayDatabases("results.sdf")
        End Try
    End Sub

    ' An empty list (Restore from FTP with no backups): Up then Enter selects nothing, A quits the list.
    <Fact>
    Public Sub EmptyListTakesUpAndEnterAndQuits()
        LoadUsers()
        Dim dialog As frmOBDAREX_ListDialog = HomeTests.Screens.frmOBDAREX_ListDialog
        Dim thrown As Exception = Nothing
        ' Exceptions from Up and Enter are caught, so that Escape still closes the list and the
        ' modal call returns.
        HomeTests.WhenShown(dialog, Sub()
                                        Try
                                            HomeTests.Press(dialog, Keys.Up)
                                            HomeTests.Press(dialog, Keys.Enter)
                                        Catch ex As Exception
                                            thrown = ex.GetBaseException()
                                        End Try
                                        HomeTests.Press(dialog, Keys.Escape)
                                    End Sub)
        Dim picked As Integer = 0
        ' Shows the list with no entries and returns once it has closed.
        alist.autolistfromarray(picked, "Backups", New String() {})
        Assert.Null(thrown)
        Assert.Equal(classalist.actionresult.quit, alist.action)
    End Sub

End Class
