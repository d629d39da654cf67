Public Class StartUpTests
    ' The instrument's start: power-up steps load every store, then the home screen opens with a live reading.
    <Fact> Public Sub PowerUpLoadsTheDatabasesAndTheHomeScreenOpens()
        Dim active As Boolean = False
        HomeTests.OnHome(Sub(home, sim) active = globals.measurementdisplayactive And polsensor.pol.updated)
        Assert.True(active)
        Assert.Equal("ENGLISH", globals.lang.loaded.ToUpper())
        Assert.False(String.IsNullOrEmpty(globals.instrument.model))
        Assert.True(globals.methods.items.Count >= 2)
        Assert.True(globals.users.member.Count >= 2)
    End Sub
End Class
