' Tests of the screens as Mono runs them: each is shown, keyed and closed through its own handlers.
Imports System.Reflection

Public Class FormTests

    Private Shared Function Run(ByVal screen As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return screen.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(screen, args)
    End Function

    ' The menu rows of a shown screen as the display has them.
    Private Shared Function Rows(ByVal screen As Form) As String
        Using bm As New Bitmap(screen.ClientSize.Width, 150)
            Using gr As Graphics = Graphics.FromImage(bm)
                gr.CopyFromScreen(screen.PointToScreen(New Point(0, 60)), Point.Empty, bm.Size)
            End Using
            Using ms As New System.IO.MemoryStream
                bm.Save(ms, Imaging.ImageFormat.Bmp)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    Private Shared Sub LoadUsers()
        LayDatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        users.loadfromdatabase()
    End Sub

    ' Main Menu opened twice: Down moves the highlight on the screen both times (Mono makes a closed
    ' dialog's window anew, so a Graphics taken once draws nowhere).
    <Fact>
    Public Sub MenuOpenedAgainRedrawsTheHighlight()
        LoadUsers()
        Dim moved As New List(Of Boolean)
        Using menu As New Menu_
            AddHandler menu.Load, Sub() menu.BeginInvoke(New MethodInvoker(Sub()
                                                                              Application.DoEvents()
                                                                              Dim before As String = Rows(menu)
                                                                              Run(menu, "picboxSoftC_MouseUp", Nothing, Nothing)
                                                                              moved.Add(Rows(menu) <> before)
                                                                              Run(menu, "picboxSoftA_MouseUp", Nothing, Nothing)
                                                                          End Sub))
            menu.ShowDialog()
            menu.ShowDialog()
        End Using
        Assert.Equal({True, True}, moved.ToArray())
    End Sub

End Class
