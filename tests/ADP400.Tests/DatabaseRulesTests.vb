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
