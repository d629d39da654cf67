' Tests of the methods through classmethods: the choice the power-up makes (frmPowerUpLoading steps 4 and 9), their
' store and their log line.

Public Class MethodTests

    ' With the presets hidden, the power-up selects the first method the user can see, not "normal".
    <Fact>
    Public Sub PowerUpWithPresetsHiddenSelectsTheFirstVisibleMethod()
        LayDatabases("CONFIG.SDF")
        Try
            methods.loadfromdatabase()
            methods.add(New classmethods.classmethod With {.name = "sucrose", .settemp = 20})
            methods.usemethods = 1
            methods.hidenom = 1
            methods.selected = 0
            methods.savesettingstodatabase()
            methods.loadfromdatabase()
            methods.initselectedmethod()
            Assert.Equal("sucrose", methods.selectedmethod.name)
        Finally
            LayDatabases("CONFIG.SDF")
            methods.loadfromdatabase()
        End Try
    End Sub

    ' A method's equation constants 4 and 5 (Setup > Methods > Advanced, e.g. a moisture) are there again after a
    ' reload, and defaulting the methods while the presets are hidden leaves the two presets, "normal" selected.
    <Fact>
    Public Sub EquationConstantsAreReloadedAndDefaultingWithPresetsHidden()
        LayDatabases("CONFIG.SDF")
        Try
            methods.loadfromdatabase()
            Dim method As New classmethods.classmethod With {.name = "starch", .settemp = 20}
            method.eqconsts(4) = 12.5!
            method.eqconsts(5) = 3.25!
            methods.add(method)
            methods.loadfromdatabase()
            Assert.Equal({12.5!, 3.25!}, {methods.items(2).eqconsts(4), methods.items(2).eqconsts(5)})
            methods.hidenom = 1
            methods.initialise()
            Assert.Equal({"normal", "span"}, methods.items.Select(Function(m) m.name))
            Assert.Equal(0, methods.selected)
        Finally
            LayDatabases("CONFIG.SDF")
            methods.loadfromdatabase()
        End Try
    End Sub

    ' The log line of a method whose scale and compensation are no longer listed shows them as "??".
    <Fact>
    Public Sub SummaryOfAMethodWhoseScaleIsNoLongerListed()
        LayDatabases("CONFIG.SDF")
        methods.loadfromdatabase()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        Dim method As New classmethods.classmethod With {.name = "old", .scale = "gone", .tc = "gone", .range = 3}
        Assert.StartsWith("old,??,??,", method.summary())
    End Sub

End Class
