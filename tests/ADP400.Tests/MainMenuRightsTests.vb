' The main menu opens Setup to users with SETUP or with EDITMETHOD (src/menu_.vb setuptext).

Public Class MainMenuRightsTests

    <Theory>
    <InlineData(4, True)>
    <InlineData(3, False)>
    <InlineData(2, False)>
    Public Sub SetupIsGreyedWithoutSetupOrEditMethod(ByVal loggedin As Integer, ByVal greyed As Boolean)
        LayDatabases("CONFIG.SDF")
        Assert.True(users.loadfromdatabase())
        users.loggedin = loggedin
        If lang.titles Is Nothing Then lang.titles = New String(57) {}
        If lang.names Is Nothing Then lang.names = New String(444) {}
        Using menu As New Menu_
            menu.setuptext(True)
            Assert.Equal(greyed, (menus.item(2).flags And 4) <> 0)
        End Using
    End Sub

End Class
