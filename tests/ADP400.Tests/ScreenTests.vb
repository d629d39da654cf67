' Tests of the screens that the menus open: the saved-results filter, the date/time entry, the
' statistics of a statistics run.
' The screens' own steps are called by name, as their key handlers call them.
Imports System.Reflection

Public Class ScreenTests

    Private Shared Function Run(ByVal screen As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return screen.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(screen, args)
    End Function

    Private Shared Sub Type(ByVal entry As frmOBDAREX_DateTimeEntry, ByVal digits As String)
        For Each c As Char In digits
            Run(entry, "typedigit", c)
        Next
    End Sub

    <Fact>
    Public Sub SampleIdFilterNarrowsTheSavedResults()
        LayDatabases("results.sdf")
        instrument.model = "ADP450"
        For Each batch As String In {"B1", "B2", "B1"}
            optics.result.batch = batch
            optics.result.datenum = Now
            optics.result.savetodatabase()
        Next
        ' The filter screen stores the sample id typed for it in filter.batch; the list counts
        ' what the filter lets through.
        Dim filter As New classconfig.classlogoptions.classfilteroptions
        Assert.Equal(3L, MenuDataSaved.loadeditem.count(filter))
        filter.batch = "B1"
        Assert.Equal(2L, MenuDataSaved.loadeditem.count(filter))
    End Sub

    <Fact>
    Public Sub DateTypedIntoTheEntryBecomesItsValue()
        config.datetime.format = 0
        datetimein.value = New Date(2000, 1, 1)
        datetimein.dateonly = True
        Using entry As New frmOBDAREX_DateTimeEntry
            Run(entry, "startentry")
            Type(entry, "15032024")
            Assert.True(Run(entry, "acceptentry"))
        End Using
        Assert.Equal(New Date(2024, 3, 15), datetimein.value)
    End Sub

    <Fact>
    Public Sub ImpossibleDateIsRefusedAndValueKept()
        config.datetime.format = 0
        datetimein.value = New Date(2023, 1, 1, 8, 30, 0)
        datetimein.dateonly = False
        Using entry As New frmOBDAREX_DateTimeEntry
            Run(entry, "startentry")
            Type(entry, "2902")
            Assert.False(Run(entry, "acceptentry"))
            ' The next field after the day and month is the year: 2024 has a 29 February.
            Run(entry, "nextfield")
            Type(entry, "2024")
            Assert.True(Run(entry, "acceptentry"))
        End Using
        Assert.Equal(New Date(2024, 2, 29, 8, 30, 0), datetimein.value)
    End Sub

    <Fact>
    Public Sub StatisticsOfTheCollectedReadings()
        Dim readings() As Double = {10.2, 10.4, 10.6}
        statresults.count = 0
        For Each r As Double In readings
            Dim m As New optics.classresult
            m.reading = r
            m.numformat = &H13
            m.temp(0) = 20
            statresults.measurement(statresults.count) = m
            statresults.count += 1
        Next
        Using screen As New frmPrintStatistics
            Run(screen, "calcstats")
            Dim stat = Function(name As String) CType(screen.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(screen), Double())
            Assert.Equal(10.4, stat("mean")(0), 6)
            Assert.Equal(0.2, stat("stddev")(0), 6)
            Assert.Equal(10.2, stat("min")(0), 6)
            Assert.Equal(10.6, stat("max")(0), 6)
            Assert.Equal(0.4, stat("spread")(0), 6)
            Assert.Equal(0.0, stat("stddev")(1), 6)
        End Using
        statresults.count = 0
    End Sub

End Class
