' Tests of the method choice the power-up makes (frmPowerUpLoading steps 4 and 9), through classmethods.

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

End Class
