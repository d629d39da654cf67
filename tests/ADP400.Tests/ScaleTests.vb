' The reading-settings job on scales: Setup > Reading > Scales (MenuSetupReading.scalelisting), driven through
' its own list dialogs and message boxes, with the library database (Databases\libraryscales.sdf) and CONFIG.SDF;
' and a reading's LIMS XML in a library scale.
Imports System.Reflection

Public Class ScaleTests

    ' Answers the screen's dialogs from a timer, one step each: a list row to select (its text, or "#n" for
    ' row n), "quit" for soft key A on a list, or "A".."D" for the soft key that closes a message box, whose
    ' text is kept in popups.
    Private Function Driver(ByVal popups As List(Of String), ByVal ParamArray steps() As String) As Timer
        Dim driverTimer As New Timer With {.Interval = 200}
        Dim stepno As Integer = 0
        Dim shown As New Showings
        AddHandler driverTimer.Tick, Sub()
                                         For Each f As Form In Application.OpenForms
                                             If f.Visible AndAlso f.GetType.Name = "MessageBoxForm" Then
                                                 ' A MsgBox (e.g. "Cannot find Database") is kept and closed.
                                                 popups.Add("MsgBox")
                                                 f.Close()
                                                 Exit Sub
                                             End If
                                             If stepno < steps.Length AndAlso (TypeOf f Is frmOBDAREX_Msgpopup OrElse TypeOf f Is frmOBDAREX_ListDialog) AndAlso shown.Ready(f) Then
                                                 Dim answer As String = steps(stepno)
                                                 stepno += 1
                                                 Dim key As String = answer
                                                 If TypeOf f Is frmOBDAREX_Msgpopup Then
                                                     popups.Add(msgpopup.message)
                                                 ElseIf answer = "quit" Then
                                                     key = "A"
                                                 Else
                                                     alist.curpos = If(answer.StartsWith("#"), CInt(answer.Substring(1)), alist.items.IndexOf(answer))
                                                     key = "D"
                                                 End If
                                                 f.GetType.GetMethod("picboxSoft" & key & "_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, Nothing})
                                                 Exit Sub
                                             End If
                                         Next
                                     End Sub
        driverTimer.Start()
        Return driverTimer
    End Function

    ' Runs the scale list as Setup > Reading > Scales does, answered by the steps; keeps CONFIG.SDF and
    ' the scale and method lists as they were.
    Private Function ScaleListing(ByVal steps() As String, ByVal check As Action) As List(Of String)
        Dim popups As New List(Of String)
        Dim keptScales As New List(Of classscales.classscale)(scales.items)
        Dim keptMethods As New List(Of classmethods.classmethod)(methods.items)
        Dim driverTimer As Timer = Driver(popups, steps)
        Try
            Using screen As New MenuSetupReading
                screen.GetType.GetMethod("scalelisting", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(screen, Nothing)
            End Using
            check()
        Finally
            driverTimer.Stop()
            LayDatabases("CONFIG.SDF")
            scales.items.Clear() : scales.items.AddRange(keptScales)
            methods.items.Clear() : methods.items.AddRange(keptMethods)
        End Try
        Return popups
    End Function

    Private Sub Prepare()
        LayDatabases("CONFIG.SDF")
        instrument.model = "ADP450"
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        scales.loadfromdatabase()
        methods.loadfromdatabase()
    End Sub

    ' + new > From Library > ventzke (°v): the scale is in CONFIG.SDF and a method reads in it.
    <Fact>
    Public Sub LibraryScaleIsAddedAndAMethodReadsInIt()
        Prepare()
        Dim popups As List(Of String) = ScaleListing({"#0", lang.names(62), "ventzke (°v)", "A", "quit"},
            Sub()
                scales.loadfromdatabase()
                Dim added As Integer = scales.findindex("ventzke (°v)", True)
                Assert.True(added >= 2)
                Dim method As New classmethods.classmethod
                method.name = "raw sugar"
                method.scale = "ventzke (°v)"
                methods.add(method)
                Assert.Equal(101, method.scaleequation())
                Assert.Equal("'v", method.scaleid())
                ' calcpol converts the degrees through the method's scale: 100 °V = 34.657°.
                Assert.Equal(100.0, optics.rescaleri(34.657, scales.findindex(method.scale, True)), 2)
            End Sub)
        Assert.Equal({lang.names(72)}, popups)
    End Sub

    ' Delete of a scale a method reads in is refused, and the scale stays.
    <Fact>
    Public Sub ScaleAMethodUsesIsNotDeleted()
        Prepare()
        scales.loadlibraryscale("specific rotation")
        Dim method As New classmethods.classmethod
        method.name = "sucrose"
        method.scale = "specific rotation"
        methods.add(method)
        Dim popups As List(Of String) = ScaleListing({"specific rotation", lang.names(61), "C", "D", "quit"},
            Sub()
                scales.loadfromdatabase()
                Assert.True(scales.findindex("specific rotation", True) >= 0)
            End Sub)
        Assert.Equal(lang.dialogs(76) & lang.dialogs(77) & lang.dialogs(78), popups(1))
    End Sub

    ' The LIMS XML of a reading in specific rotation gives the concentration it is worked out with, though the method
    ' has no limits.
    <Fact>
    Public Sub LimsXmlGivesTheConcentrationWithoutLimits()
        Prepare()
        scales.loadlibraryscale("specific rotation")
        scales.loadfromdatabase()
        config.record.limsoutputfields = classconfig.classrecordoptions.r_method
        Try
            Dim result As New optics.classresult
            result.method.scale = "specific rotation"
            result.eqconsts(3) = 12.5!
            Assert.Contains("<conc><value>12.5000</value>", result.outputxml())
        Finally
            config.loadfromdatabase()
        End Try
    End Sub

    ' A purity user equation that starts with a bracket, worked out as the reading does (optics.calcpol).
    <Fact>
    Public Sub UserEquationStartingWithABracket()
        Dim equation As String = udecalculator.prepareforcalc("(2 + 3) * 4")
        equation = udecalculator.EnumArgument(equation, Nothing)
        Assert.Equal(20.0, udecalculator.calcBracketEqu(equation, Nothing))
    End Sub

End Class
