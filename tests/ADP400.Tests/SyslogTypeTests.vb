' The callers' extra syslog type names share the 8 type indexes the filter and the log screen know.

Public Class SyslogTypeTests

    <Theory>
    <InlineData(classsyslog.types.zero, "Calibration")>
    <InlineData(classsyslog.types.settingchange, "Configuration")>
    <InlineData(classsyslog.types.err, "Error Message")>
    <InlineData(classsyslog.types.warning, "Information")>
    <InlineData(classsyslog.types.userchange, "Security")>
    <InlineData(classsyslog.types.pdf_report_created, "File Saved")>
    Public Sub ExtraTypeNamesShowAsTheirLogType(ByVal type As classsyslog.types, ByVal expected As String)
        Assert.Equal(expected, New classsyslog().typetext(type, False))
    End Sub

End Class
