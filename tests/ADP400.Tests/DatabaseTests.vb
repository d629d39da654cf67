' Tests of the databases through the program's own classes: a reading, a system-log event, a method, a
' user and the calibration are saved and read back as after a restart.

Public Class DatabaseTests

    ''' <summary>
    ''' Each test lays only the database it uses.
    ''' </summary>
    <Fact>
    Public Sub ReadingSavedIsANewRowOfResults()
        LayDatabases("results.sdf")
        instrument.model = "ADP450"
        Dim reading As New optics.classresult
        reading.reading = 12.345
        reading.batch = "B-7"
        reading.datenum = New Date(2026, 3, 4, 5, 6, 7)
        reading.savetodatabase()
        reading.batch = "B-8"
        ' Saving the same object twice gives two rows, so savetodatabase inserts a new row each
        ' time rather than updating the first one.
        reading.savetodatabase()
        Assert.Equal(2L, reading.noofsavedresults())
        Dim loaded As New optics.classresult
        Assert.True(loaded.loadfromdatabase(1, True))
        Assert.Equal(1L, loaded.i)
        Assert.Equal(12.345, loaded.reading, 3)
        Assert.Equal("B-8", loaded.batch)
        ' The model was never set on the reading, so ADP450 must come from instrument.model at the
        ' time of the save.
        Assert.Equal("ADP450", loaded.model)
        Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), loaded.datenum)
    End Sub

    <Fact>
    Public Sub EventIsANewRowOfSyslog()
        LayDatabases("syslog.sdf")
        Dim log As New classsyslog
        log.add(classsyslog.types.LOGENTRY_INFO, "tester", "first")
        ' The apostrophe checks that a quote in the text survives the SQL write and read.
        log.add(classsyslog.types.LOGENTRY_ERROR, "tester", "it's second")
        Assert.Equal(2L, log.count(""))
        Assert.True(log.load(1))
        Assert.Equal(classsyslog.types.LOGENTRY_ERROR, log.type)
        Assert.Equal("tester", log.username)
        Assert.Equal("it's second", log.text)
        ' Only two events exist, at positions 0 and 1, so position 2 fails to load.
        Assert.False(log.load(2))
    End Sub

    ' Event times are written as Date.ToString; the filter compares them with 'yyyy-MM-dd' bounds.
    <Fact>
    Public Sub EventsFilterByDate()
        LayDatabases("syslog.sdf")
        Dim log As New classsyslog
        log.add(classsyslog.types.LOGENTRY_INFO, "tester", "today")
        Dim filter As New classconfig.classlogoptions.classfilteroptions
        ' The event's own time lies inside the window from yesterday to today and outside the
        ' window from tomorrow to the day after.
        filter.startdate = Today.AddDays(-1)
        filter.enddate = Today
        Assert.Equal(1L, log.count(filter))
        filter.startdate = Today.AddDays(1)
        filter.enddate = Today.AddDays(2)
        Assert.Equal(0L, log.count(filter))
    End Sub

    <Fact>
    Public Sub MethodAddedIsThereAfterReload()
        LayDatabases("CONFIG.SDF")
        methods.loadfromdatabase()
        ' The laid database holds two methods, so the one added here becomes the third item, with
        ' i=2.
        Assert.Equal({"normal", "span"}, methods.items.Select(Function(m) m.name).ToArray())
        Dim method As New classmethods.classmethod
        method.name = "sucrose"
        ' The degree sign checks that non-ASCII text comes back unchanged.
        method.scale = "iss (°z)"
        method.tubelength = 100
        methods.add(method)
        methods.loadfromdatabase()
        Assert.Equal(3, methods.items.Count)
        Assert.Equal("sucrose", methods.items(2).name)
        Assert.Equal(2L, methods.items(2).i)
        Assert.Equal("iss (°z)", methods.items(2).scale)
        Assert.Equal(100.0!, methods.items(2).tubelength)
    End Sub

    <Fact>
    Public Sub UserAddedIsThereAfterReload()
        LayDatabases("CONFIG.SDF")
        Assert.True(users.loadfromdatabase())
        Assert.Equal(5, users.member.Count)
        Assert.Equal("administrator", users.member(2).name)
        Assert.Equal(classusers.enumapprovals.REVIEWER, users.usertype(3).approval)
        Dim user As New classusers.classmember
        user.name = "jo"
        user.actualname = "Jo Bloggs"
        user.usertype = "operator"
        user.pin = "456"
        users.add(user)
        users.loadfromdatabase()
        ' The five laid users become six, and the new member takes index 5 with i=5.
        Assert.Equal(6, users.member.Count)
        Assert.Equal("Jo Bloggs", users.member(5).actualname)
        Assert.Equal("456", users.member(5).pin)
        Assert.Equal(5L, users.member(5).i)
    End Sub

    ' calib.save widens the details columns first (INFORMATION_SCHEMA); if that query failed nothing would be written.
    <Fact>
    Public Sub CalibrationSavedIsThereAfterReload()
        LayDatabases("sensor.sdf")
        instrument.model = "ADP450"
        optics.calib.load()
        Assert.Equal(1.0, optics.calib.current.spanconst)
        optics.calib.current.spanconst = 1.0123
        optics.calib.current.lastspandetails = New String("x"c, 130)
        optics.calib.save()
        ' Zeroing spanconst before the load shows that 1.0123 is read back from sensor.sdf.
        optics.calib.current.spanconst = 0
        optics.calib.load()
        Assert.Equal(1.0123, optics.calib.current.spanconst, 6)
        Assert.Equal(130, optics.calib.current.lastspandetails.Length)
    End Sub

    <Fact>
    Public Sub ServiceHistoryTableIsCreatedWhenMissing()
        LayDatabases("instrument.sdf")
        maintenance.load(0)
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\instrument.sdf", "<db-password>")
        ' A single load on the laid instrument.sdf leaves servicehistory present with one row.
        Assert.Equal(1L, SQL.Count("servicehistory", "i"))
        SQL.DB_Open(False)
        ' The second load runs against the table that now exists, so this path is also covered.
        maintenance.load(0)
    End Sub

    ' The serial log dump reads events by position; an event cleared singly leaves a gap in the keys.
    <Fact>
    Public Sub EventReadByPositionAfterOneWasCleared()
        LayDatabases("syslog.sdf")
        Dim log As New classsyslog
        For Each text As String In {"first", "second", "third"}
            log.add(classsyslog.types.LOGENTRY_INFO, "tester", text)
        Next
        Dim key As String = ""
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        ' The key is read from the database so that the middle event is cleared by its real i,
        ' which leaves a gap between the other two keys.
        SQL.Get_Text_Generic("i", "syslog", "text='second'", key)
        log.clearindividual(CInt(key), False)
        Assert.Equal(2L, log.count(""))
        ' Position 1 now yields "third", so load steps over the gap by position rather than
        ' looking up key 1.
        Assert.True(log.load(1))
        Assert.Equal("third", log.text)
    End Sub

End Class
