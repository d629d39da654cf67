' The main menu opens Setup to users with SETUP or with EDITMETHOD (src/menu_.vb setuptext).

Public Class MainMenuRightsTests

    <Theory>
    <InlineData(4, True)>
    <InlineData(3, False)>
    <InlineData(2, False)>
    Public Sub SetupIsGreyedWithoutSetupOrEditMethod(ByVal loggedin As Integer, ByVal greyed As Boolean)
        ' Each case lays CONFIG.SDF again, so the rights of the user type picked by loggedin come
        ' from that database and not from rights an earlier test changed.
        LayDatabases("CONFIG.SDF")
        Assert.True(users.loadfromdatabase())
        users.loggedin = loggedin
        ' The text arrays are created empty only when no language is loaded, so setuptext can
        ' build the menu without a language file.
        If lang.titles Is Nothing Then lang.titles = New String(57) {}
        If lang.names Is Nothing Then lang.names = New String(444) {}
        Using menu As New Menu_
            menu.setuptext(True)
            ' The test takes bit 4 of the third item's flags as the greyed mark.
            Assert.Equal(greyed, (menus.item(2).flags And 4) <> 0)
        End Using
    End Sub

    ' Setup > Methods, methods on, for a user with SETUP but not EDITMETHOD: quitting the method settings
    ' leaves it (a driver stops it at the 3rd showing should the settings come back).
    <Fact>
    Public Sub MethodSettingsQuitLeavesMethodsWithoutEditMethod()
        LayDatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        config.loadfromdatabase()
        Assert.True(users.loadfromdatabase())
        methods.loadfromdatabase()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        ' IdleExitOff returns the earlier keeploggedin value, which the Finally block puts back.
        Dim keep As Integer = IdleExitOff()
        users.usertype(4).rights = classusers.enumrights.READ Or classusers.enumrights.SETUP
        users.loggedin = 4
        methods.usemethods = 1
        Dim showings As Integer = 0
        Dim shown As New Showings
        Dim driver As New Timer With {.Interval = 200}
        ' This handler runs on the UI thread every 200 ms while listMethods blocks. It counts each
        ' new showing of the method settings screen and quits that screen with soft key A. On a
        ' third showing it also sets the home-press quit, so the list returns instead of looping.
        AddHandler driver.Tick, Sub()
                                    Dim settings As Form = HomeTests.Screens.MenuSetupMethodSettings
                                    If Not shown.Ready(settings) Then Return
                                    showings += 1
                                    If showings = 3 Then menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.homepress
                                    UsbDataTests.Run(settings, "picboxSoftA_Click", Nothing, Nothing)
                                End Sub
        driver.Start()
        Try
            Using setup As New MenuSetup
                setup.timerUpdateHeader.Enabled = False
                setup.listMethods()
            End Using
        Finally
            ' The timer is disposed first, so it cannot click into screens while the databases are
            ' laid and reloaded.
            driver.Dispose()
            menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no
            users.keeploggedin = keep
            users.loggedin = 0
            LayDatabases("CONFIG.SDF")
            users.loadfromdatabase()
            methods.loadfromdatabase()
            config.loadfromdatabase()
        End Try
        ' One showing means quitting the settings also left the method list.
        Assert.Equal(1, showings)
    End Sub

End Class
