' Forms that test the inc/dec (up/down, increase/decrease ...) menu actions act on the Right/Left keys.

Public Class MenuActionKeyTests

    <Theory>
    <InlineData(classmenu.menuaction.right, 0, 1)>
    <InlineData(classmenu.menuaction.left, 1, 0)>
    Public Sub LeftRightToggleTheDisplaySetting(ByVal action As classmenu.menuaction, ByVal before As Byte, ByVal after As Byte)
        If lang.names Is Nothing Then lang.names = New String(444) {}
        If lang.values Is Nothing Then lang.values = New String(186) {}
        ' Each case starts from the other value, so a right press must move header from 0 to 1 and
        ' a left press from 1 to 0.
        config.disp.header = before
        Dim keep As Integer = IdleExitOff()
        Using form As New MenuSetupSystemDispConfig
            form.setuptext(True)
            menus.curpos = 0
            menus.action = action
            form.menuactions()
        End Using
        ' This is put back before the assert, so a failed check does not leave idle exit off.
        users.keeploggedin = keep
        Assert.Equal(after, config.disp.header)
    End Sub

End Class
