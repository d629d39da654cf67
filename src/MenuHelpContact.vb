' Shows contact information as full-width picture pages below a title header. The C soft button
' pages back, D pages forward and A dismisses the form. On load it looks for replacement pictures
' on the storage card and accepts them only if they match the size of the built-in first picture;
' otherwise it uses the two built-in resource pictures. The page index and page count set at load
' drive both drawContactDetails and the paint handlers that decide which navigation labels appear.
' Keys are routed through the same handlers as taps, and any input restarts the idle timer, whose
' expiry closes the form.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms
Imports System.Drawing.Imaging

Public Class MenuHelpContact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reused on every header tick: drawHeader redraws into this one bitmap, and it is then
    ''' assigned to the header picture box.
    ''' </summary>
    Dim headerbitmap As Bitmap = New Bitmap(480, globals.headerheight)

    Private WithEvents timerIdleExit As New Timer

    Dim bmcustom0 As Bitmap
    Dim bmcustom1 As Bitmap
    Dim bmcustom2 As Bitmap
    ''' <summary>
    ''' True only when the first custom picture was accepted; it makes drawContactDetails use
    ''' bmcustom0..2 instead of the resource pictures.
    ''' </summary>
    Dim custombitmap As Boolean

    ''' <summary>
    ''' Zero-based page index; navigation keeps it between 0 and noofpages - 1.
    ''' </summary>
    Dim page As Byte = 0
    Dim noofpages As Byte = 0
    Dim NOOFPAGES_BUILTIN As Byte = 2

    ''' <summary>
    ''' When True, the next key release is consumed: the flag is cleared instead of acting on the
    ''' key.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Stops both timers so neither ticks while the form closes, then disposes whichever custom
    ''' pictures were loaded; the resource pictures are left alone.
    ''' </summary>
    Private Sub MenuHelpContact_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.timerUpdateHeader.Enabled = False

        Me.timerIdleExit.Enabled = False

        If Not bmcustom0 Is Nothing Then
            bmcustom0.Dispose()
        End If
        If Not bmcustom1 Is Nothing Then
            bmcustom1.Dispose()
        End If
        If Not bmcustom2 Is Nothing Then
            bmcustom2.Dispose()
        End If
    End Sub

    Private Sub MenuHelpContact_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim w As Integer
        Dim h As Integer
        Dim okcombined As Boolean = True

        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour

        labTitle.Text = globals.lang.names(286)

        page = 0
        noofpages = 0
        custombitmap = False

        ' Every custom picture must match these dimensions exactly, so a picture even one pixel
        ' smaller is rejected.
        w = My.Resources.bm_contactinfo0.Width
        h = My.Resources.bm_contactinfo0.Height

        ' The user folder takes priority: if its contactinfo0.png exists, the other Pictures
        ' folder is never consulted, even when the user picture is rejected.
        If IO.File.Exists("\SDMemory\ADP400\User\Pictures\contactinfo0.png") = True Then
            ' ReadAllBytes closes the file straight away, and the bitmap decodes from the
            ' in-memory copy.
            bmcustom0 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\User\Pictures\contactinfo0.png")))
            If bmcustom0.Width = w And bmcustom0.Height = h Then
                custombitmap = True
                noofpages = noofpages + 1
            Else
                custombitmap = False
                okcombined = False
            End If

            ' Pictures are accepted only in sequence: picture 1 needs picture 0 accepted, and
            ' picture 2 needs picture 1. For example, with files 0 and 2 present but 1 missing,
            ' okcombined becomes False and noofpages stays 1.
            If okcombined = True And IO.File.Exists("\SDMemory\ADP400\User\Pictures\contactinfo1.png") = True Then
                bmcustom1 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\User\Pictures\contactinfo1.png")))
                If bmcustom1.Width = w And bmcustom1.Height = h Then
                    noofpages = noofpages + 1
                Else
                    okcombined = False
                End If
            Else
                okcombined = False
            End If

            If okcombined = True And IO.File.Exists("\SDMemory\ADP400\User\Pictures\contactinfo2.png") = True Then
                bmcustom2 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\User\Pictures\contactinfo2.png")))
                If bmcustom2.Width = w And bmcustom2.Height = h Then
                    noofpages = noofpages + 1
                End If
            End If
        Else
            If IO.File.Exists("\SDMemory\ADP400\Pictures\contactinfo0.png") = True Then
                bmcustom0 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\Pictures\contactinfo0.png")))
                If bmcustom0.Width = w And bmcustom0.Height = h Then
                    custombitmap = True
                    noofpages = noofpages + 1
                Else
                    custombitmap = False
                    okcombined = False
                End If

                If okcombined = True And IO.File.Exists("\SDMemory\ADP400\Pictures\contactinfo1.png") = True Then
                    bmcustom1 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\Pictures\contactinfo1.png")))
                    If bmcustom1.Width = w And bmcustom1.Height = h Then
                        noofpages = noofpages + 1
                    Else
                        okcombined = False
                    End If
                Else
                    okcombined = False
                End If

                If okcombined = True And IO.File.Exists("\SDMemory\ADP400\Pictures\contactinfo2.png") = True Then
                    bmcustom2 = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\Pictures\contactinfo2.png")))
                    If bmcustom2.Width = w And bmcustom2.Height = h Then
                        noofpages = noofpages + 1
                    Else
                        custombitmap = False
                    End If
                End If
            End If
        End If

        ' Without an accepted custom first picture, the count is fixed at the built-in two pages.
        ' For example, with no card files, custombitmap stays False and noofpages becomes 2, so
        ' pages 0 and 1 are reachable.
        If Not custombitmap Then
            noofpages = NOOFPAGES_BUILTIN
        End If

        ' Draws the header once straight away so it is visible before the first timer tick.
        timerUpdateHeader_Tick(sender, e)

        Me.timerUpdateHeader.Enabled = True

        ' Starts the idle-exit countdown; the key and mouse handlers restart it through
        ' kickIdleExit.
        globals.menus.setupIdleExit(Me.timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Maps hardware keys onto the soft-button press handlers so the pressed colour shows. Nothing
    ''' is passed as the event data because those handlers never read it.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        globals.menus.kickIdleExit(Me.timerIdleExit)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Return
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' The release handlers restore the button colour and perform the button's action, so a key
    ''' acts on release, like a tap.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If Not buttonheld Then
            globals.menus.kickIdleExit(Me.timerIdleExit)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Return
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the form when it is shown modally; the header timer is stopped
    ''' first.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.timerUpdateHeader.Enabled = False

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Pages back. The new page is drawn directly onto the form without a full repaint. The C and D
    ''' buttons are then refreshed so their paint handlers show or hide the labels for the new
    ''' position.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If page > 0 Then
            page = page - 1

            Dim g As Graphics = Me.CreateGraphics
            drawContactDetails(g)
            g.Dispose()

            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
        End If
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' With noofpages = 2, page 0 moves to 1; at page 1 the test 1 < 1 fails, so nothing
        ' happens.
        If page < noofpages - 1 Then
            page = page + 1

            Dim g As Graphics = Me.CreateGraphics
            drawContactDetails(g)
            g.Dispose()

            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Friend, like the A and D release handlers, so these can be invoked from outside the form.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)

        ' Only the colour changes on press; the action runs on release in picboxSoftA_MouseUp.
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)

        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub


    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' Drawn with an empty caption, so this button shows no label.
        globals.drawbutton("", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)

        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' The back label is drawn only when an earlier page exists, which hides it on page 0.
        If page > 0 Then
            globals.drawbutton(globals.lang.keyrefs(26), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)

        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' The forward label is drawn only when a later page exists, which hides it on the last
        ' page.
        If page < noofpages - 1 Then
            globals.drawbutton(globals.lang.keyrefs(22), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.right)
        End If
    End Sub

    ''' <summary>
    ''' Fires periodically once enabled at load, redrawing the header bitmap with the title text and
    ''' reassigning it to the picture box.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint draws the menu frame first and then the current page over it.
    ''' </summary>
    Private Sub MenuHelpContact_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        globals.drawmenuframe(e.Graphics, True)
        drawContactDetails(e.Graphics)
    End Sub

    ''' <summary>
    ''' Draws the page picture at the left edge, 4 pixels below the header. Pages 0 and 1 come from
    ''' the custom pictures or the resources; page 2 is drawn only from a custom picture.
    ''' </summary>
    Private Sub drawContactDetails(ByRef g As Graphics)
        If page = 0 Then
            If custombitmap Then
                g.DrawImage(bmcustom0, 0, globals.headerheight + 4)
            Else
                g.DrawImage(My.Resources.bm_contactinfo0, 0, globals.headerheight + 4)
            End If
        ElseIf page = 1 Then
            If custombitmap Then
                g.DrawImage(bmcustom1, 0, globals.headerheight + 4)
            Else
                g.DrawImage(My.Resources.bm_contactinfo1, 0, globals.headerheight + 4)
            End If
        Else
            If custombitmap Then
                g.DrawImage(bmcustom2, 0, globals.headerheight + 4)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After the idle action runs, the form closes through the same path as the A button.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        globals.menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
