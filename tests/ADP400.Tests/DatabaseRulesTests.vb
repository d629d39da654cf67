' Tests of what the SQL Server Compact stand-in does where SQLite differs, through the program's SQL module.

Public Class DatabaseRulesTests

    Private Const CONFIGDB As String = "\SDMemory\ADP400\Databases\CONFIG.SDF"

    ' Get_Column leaves its reader open on the shared command; the next call sets CommandText again.
    <Fact>
    Public Sub ReaderLeftOpenDoesNotBlockTheNextCommand()
        LayDatabases("CONFIG.SDF")
        Dim names(10) As String
        SQL.DB_Open(True, CONFIGDB, "<db-password>")
        SQL.Get_Column("name", "methods", names)
        Assert.Equal(2L, SQL.Count("methods", "i"))
        Assert.True(SQL.Edit_Table("methods", "tubelength=100", "i=1"))
        SQL.DB_Open(False)
    End Sub

    ' MenuDataSyslog keeps syslog.sdf open on the shared connection while events are added through another.
    <Fact>
    Public Sub ReaderLeftOpenDoesNotBlockAnotherConnection()
        LayDatabases("syslog.sdf")
        Dim log As New classsyslog
        log.add(classsyslog.types.LOGENTRY_INFO, "tester", "first")
        Dim rows(6, 10) As String
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        SQL.Get_Table("syslog", rows, 0, 0)
        log.add(classsyslog.types.LOGENTRY_INFO, "tester", "second")
        Assert.Equal(2L, SQL.Count("syslog", "i"))
        SQL.DB_Open(False)
    End Sub

    <Fact>
    Public Sub TextComparesIgnoreCase()
        LayDatabases("CONFIG.SDF")
        Dim value As String = ""
        SQL.DB_Open(True, CONFIGDB, "<db-password>")
        Assert.NotEqual(0, SQL.Get_Text_Generic("value", "config", "lookup='USERS_PinLength'", value))
        Assert.Equal("3", value)
        Assert.NotEqual(0, SQL.Set_Text_Generic("value", "config", "lookup='Methods_Selected'", "'1'"))
        Assert.Equal(1L, SQL.Count("users", "i", "name='OPERATOR' AND i='4'"))
        Assert.Equal(0L, SQL.Count("users", "i", "name<>'Operator' AND i=4"))
        SQL.DB_Open(False)
    End Sub

    <Fact>
    Public Sub ColumnSizeIsTheDeclaredLength()
        LayDatabases("results.sdf")
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<results-db-password>")
        Assert.Equal(100L, SQL.Get_Column_Max_Length("results", "batch"))
        Assert.Equal(24L, SQL.Get_Column_Max_Length("Results", "Location"))
        Assert.Equal(-1L, SQL.Get_Column_Max_Length("results", "reading"))
        Assert.True(SQL.Ensure_ColumnWidth("results", "usertype", 24))
        Assert.False(SQL.Ensure_ColumnWidth("results", "nosuchcolumn", 24))
        SQL.DB_Open(False)
    End Sub

    ' SQL CE returned 0 from CREATE TABLE, so createpasswordcache stops after the first table.
    <Fact>
    Public Sub PasswordCacheDatabaseIsCreated()
        IO.File.Delete("/SDMemory/ADP400/Databases/nuapc.sdf")
        LayDatabases("syslog.sdf")
        Assert.False(userauthenticator.createpasswordcache())
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\nuapc.sdf", "<db-password>")
        Assert.Equal(0L, SQL.Count("information", "lookup"))
        Assert.Equal(-1L, SQL.Count("passwordcache", "username"))
        SQL.DB_Open(False)
    End Sub

End Class
