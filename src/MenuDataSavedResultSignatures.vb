' Shows the submitter, reviewer and approver signatures of the saved result held in
' MenuDataSaved.loadeditem, one per page, and lets the logged-in user sign them. Soft button D
' steps the page 0→1→2→0, C runs the signing flow (re-login, pass/fail popup, comment entry,
' save), and A closes the form with OK. Keys F1–F4, Escape and Enter are routed to the same mouse
' handlers. The shared flag signenabled, set by calcsignenabled on load and after each signing
' attempt, gates both the C button label and its action. One timer redraws the header and another
' closes the form when idle.
Imports System.Data.SqlServerCe
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET.PDFFile
Public Class MenuDataSavedResultSignatures
    ''' <summary>
    ''' Header image, 480 wide and globals.headerheight high; timerUpdateHeader_Tick redraws it and
    ''' assigns it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New System.Drawing.Bitmap(480, globals.headerheight)
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Index of the signature shown: 0 submitter, 1 reviewer, 2 approver. picboxSoftD_Click wraps
    ''' it back to 0 after 2.
    ''' </summary>
    Private page As Byte = 0
    ''' <summary>
    ''' True when the logged-in user may still sign at least one unsigned slot. It is written only
    ''' by calcsignenabled and read by the C button's paint and click handlers.
    ''' </summary>
    Private signenabled As Boolean

#Region "Standard Screen Functions"
    ''' <summary>
    ''' Both timers are stopped so neither tick runs against a form that is closing.
    ''' </summary>
    Private Sub MenuDataSavedResultSignatures_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub MenuDataSavedResultSignatures_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim g As Graphics = Me.CreateGraphics
        g.Dispose()
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = globals.backgroundcolour

        labTitle.Font = globals.stdfont
        labTitle.Text = globals.lang.names(196)

        ' Each time the form opens it starts on the submitter page.
        page = 0
        ' The flag is computed before the first paint so the C button label matches the user's
        ' rights.
        calcsignenabled()

        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        ' The tick handler is called directly so the header is drawn at once rather than after the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

        globals.menus.setupIdleExit(timerIdleExit, 0)

    End Sub
    ''' <summary>
    ''' Approval levels are cumulative: level n may sign slots 1 to n, and any level of 3 or more is
    ''' treated as 3. For example, a level-2 user sees the flag set when the submitter has signed
    ''' and the reviewer has not, but a level-1 user with a signed submitter slot gets False.
    ''' </summary>
    Private Sub calcsignenabled()
        signenabled = False
        If globals.users.member(globals.users.loggedin).returnApprovalLevel >= 1 Then
            If MenuDataSaved.loadeditem.signaturesubmitter.result = optics.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If
        If globals.users.member(globals.users.loggedin).returnApprovalLevel >= 2 Then
            If MenuDataSaved.loadeditem.signaturereviewer.result = optics.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If
        If globals.users.member(globals.users.loggedin).returnApprovalLevel >= 3 Then
            If MenuDataSaved.loadeditem.signatureapprover.result = optics.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Key presses call the MouseDown handlers with Nothing for e, and those handlers never read e.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        globals.menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub
    ''' <summary>
    ''' When this is True, the next KeyUp is consumed and the flag is cleared, so that release does
    ''' not trigger a click.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If Not (buttonheld) Then
            globals.menus.kickIdleExit(timerIdleExit)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult ends the modal form. The header timer is stopped first so it does not
    ''' tick during closing.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' The B button has no action, and its paint handler draws nothing.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Idle exit is switched off while the login, popup and comment dialogs are open. At the
        ' end it is kicked again, or the form is closed.
        timerIdleExit.Enabled = False
        If signenabled = True Then
            ' The current user index is kept so it can be restored if the login fails or someone
            ' else logs in. CByte throws if the index is above 255.
            Dim x As Byte = CByte(globals.users.loggedin)
            If globals.users.login(globals.lang.names(384), globals.globalheadercolour, "") = True Then
                ' Only the user who was logged in when the screen opened may sign. If a different
                ' user logs in, the else branch switches back and shows a message.
                If globals.users.loggedin = x Then
                    Dim res As Integer = globals.msgpopup.showdialog(globals.lang.names(384), globals.lang.dialogsnext(613, 1), globals.lang.keyrefsmuli({1, 0, 50, 51}), 4, False, False, False, False, False, False, False)
                    ' Popup result 4 maps to pass and 8 to fail. Any other result leaves every
                    ' slot unsigned.
                    If res = 4 Or res = 8 Then
                        Dim resultsign As optics.classresult.classsignature.signresult
                        If res = 4 Then
                            resultsign = optics.classresult.classsignature.signresult.pass
                        ElseIf res = 8 Then
                            resultsign = optics.classresult.classsignature.signresult.fail
                        Else
                            resultsign = optics.classresult.classsignature.signresult.notsigned
                        End If
                        'get comment
                        globals.alphain.title = globals.lang.names(384)
                        ' The comment entry is prefilled with "-" and limited to 24 characters. It
                        ' allows mixed case starting in lower case; allowcase is reset after the
                        ' dialog so later callers of the shared alphain are not affected.
                        globals.alphain.caption = globals.lang.names(379) & ":"
                        globals.alphain.text = "-"
                        globals.alphain.maxtextlen = 24
                        globals.alphain.allowcase = True
                        globals.alphain.lcase = True
                        globals.alphain.showdialog()
                        globals.alphain.allowcase = False
                        ' Only an enter action continues. Any other action leaves the signatures
                        ' untouched.
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            ' All slots signed in this pass share one timestamp.
                            Dim nowdate As Date = Now
                            Dim sign As optics.classresult.classsignature = Nothing
                            Dim signname As String = ""
                            ' Every unsigned slot up to the user's level gets the same result,
                            ' time, name, type and comment. For example, a level-3 user facing a
                            ' signed submitter slot and unsigned reviewer and approver slots signs
                            ' both of the latter. Each is saved under its name ("reviewer",
                            ' "approver") with the item's i.
                            For j As Integer = 1 To 3 Step 1
                                If globals.users.member(globals.users.loggedin).returnApprovalLevel >= j Then
                                    Select Case j
                                        Case 1
                                            sign = MenuDataSaved.loadeditem.signaturesubmitter
                                            signname = "submitter"
                                        Case 2
                                            sign = MenuDataSaved.loadeditem.signaturereviewer
                                            signname = "reviewer"
                                        Case 3
                                            sign = MenuDataSaved.loadeditem.signatureapprover
                                            signname = "approver"
                                    End Select
                                    ' Slots that are already signed are never overwritten.
                                    If sign.result = optics.classresult.classsignature.signresult.notsigned Then
                                        sign.result = resultsign
                                        sign.datetime = nowdate
                                        sign.name = globals.users.member(globals.users.loggedin).actualname
                                        sign.type = globals.users.member(globals.users.loggedin).usertype
                                        sign.comment = globals.alphain.text
                                        'save
                                        sign.save(signname, MenuDataSaved.loadeditem.i, True)
                                    End If
                                End If
                            Next j
                            ' SQL.DB_Open is called after the saves. Refresh then repaints the
                            ' current page so it shows the new values.
                            SQL.DB_Open(False, "", "")
                            Refresh()
                        End If
                    End If
                Else
                    'return to original user, the comment must be entered by the original user
                    globals.users.loginuser(x, "")
                    ' Shown after the original user has been restored, to explain why nothing was
                    ' signed.
                    globals.msgpopup.showdialog(globals.lang.names(384), globals.lang.dialogsnext(615, 3), globals.lang.keyrefsmuli({1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                End If
            Else
                'return to originally selected user
                globals.users.loginuser(x, "")
            End If
        End If
        ' The flag is recomputed so the C button disappears once nothing is left for this user to
        ' sign.
        Me.calcsignenabled()
        ' When the menu system asks to quit to the measurement display, the form closes through
        ' the A click path instead of resuming idle timing.
        If globals.menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            globals.menus.kickIdleExit(timerIdleExit)
        Else
            picboxSoftA_Click(Nothing, Nothing)
        End If
        ' Repainting C makes its label appear or vanish to match the new signenabled.
        picboxSoftC.Refresh()
    End Sub

    ''' <summary>
    ''' The page is drawn immediately on a fresh Graphics, not by invalidating the form. Only the
    ''' body area is cleared by drawpage.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        page += 1
        If page > 2 Then page = 0
        Dim gpage As Graphics = Me.CreateGraphics()
        drawpage(gpage)
        gpage.Dispose()
    End Sub

    ''' <summary>
    ''' The soft-button pattern for A–D: MouseDown restarts idle timing and shows the pressed
    ''' colour, and MouseUp restores the colour and runs the click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' The label is drawn only when signing is possible, so the button looks blank otherwise
        ' even though clicks still arrive.
        If signenabled = True Then globals.drawbutton(globals.lang.names(386), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(52), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    ''' <summary>
    ''' Redraws the header from scratch each tick and reassigns the image so the picture box shows
    ''' it.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, globals.lang.names(380), False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    ''' <summary>
    ''' A full repaint clears the form, draws the frame, then draws the current page on top.
    ''' </summary>
    Private Sub MenuDataSavedResultSignatures_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        drawpage(e.Graphics)
    End Sub
#End Region

    ''' <summary>
    ''' The cleared band runs from 4 px below the header to 4 px above the footer: it starts at
    ''' headerheight+4 and is screenheight−headerheight−footerheight−8 high. Note that
    ''' drawSignatureDetails gets xval (18) as its label column and xposColA (115) as its value
    ''' column.
    ''' </summary>
    Private Sub drawpage(ByRef g As Graphics)
        Dim lcdstring As String = ""
        Dim ypos As Integer = 52
        Dim linespacingnormal As Integer = 24
        Dim xposColA As Integer = 115
        Dim xposColB As Integer = 248
        Dim xposColC As Integer = 339

        Dim xval As Integer = 18
        Dim xvalsmall As Integer = 28
        ' The fonts are created on every draw and disposed at the end of this method.
        Dim ftsmalltitles As New System.Drawing.Font(globals.stdfont.Name, 10, FontStyle.Regular)
        Dim ftsmallcaptions As New System.Drawing.Font(globals.stdfontbold.Name, 10, FontStyle.Bold)
        Dim ftsmallvalues As New System.Drawing.Font(globals.stdfont.Name, 10, FontStyle.Regular)
        Dim bgbrush As New SolidBrush(BackColor)
        g.FillRectangle(bgbrush, 0, globals.headerheight + 4, 480, globals.screenheight - globals.headerheight - globals.footerheight - 8)
        bgbrush.Dispose()
        With MenuDataSaved.loadeditem
            If page = 0 Then
                drawSignatureDetails(g, ypos, .signaturesubmitter, globals.lang.names(381), linespacingnormal, xval, xposColA, ftsmalltitles, ftsmallcaptions, ftsmallvalues)
            ElseIf page = 1 Then
                drawSignatureDetails(g, ypos, .signaturereviewer, globals.lang.names(382), linespacingnormal, xval, xposColA, ftsmalltitles, ftsmallcaptions, ftsmallvalues)
            ElseIf page = 2 Then
                drawSignatureDetails(g, ypos, .signatureapprover, globals.lang.names(383), linespacingnormal, xval, xposColA, ftsmalltitles, ftsmallcaptions, ftsmallvalues)
            End If
        End With
        ftsmalltitles.Dispose()
        ftsmallcaptions.Dispose()
        ftsmallvalues.Dispose()
    End Sub

    ''' <summary>
    ''' Draws rows 24 px apart starting at ypos. With ypos 52, the icon row is at 52, the result at
    ''' 76, then date 100, time 124, name 148, type 172 and comment 196. ypos is passed ByRef and
    ''' comes back advanced by two more spacings, to 244.
    ''' </summary>
    Private Sub drawSignatureDetails(ByRef g As Graphics, ByRef ypos As Integer, ByVal signature As optics.classresult.classsignature, ByVal caption As String, ByVal linespacingnormal As Integer, ByVal xposColA As Integer, ByVal xposColB As Integer, ByRef ftsmalltitles As System.Drawing.Font, ByRef ftsmallcaptions As System.Drawing.Font, ByRef ftsmallvalues As System.Drawing.Font)
        drawSignatureStatusIcon(g, xposColA, ypos, signature, caption, ftsmalltitles)

        ypos += linespacingnormal
        g.DrawString(globals.lang.names(385) & ":", ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
        g.DrawString(signature.resultstring(False), ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
        ypos += linespacingnormal
        ' An unsigned slot keeps the same row labels but shows "-" for every value, so the layout
        ' does not shift between states.
        If signature.result = optics.classresult.classsignature.signresult.notsigned Then
            g.DrawString(globals.lang.names(136), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(89), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(76), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(199) & ":", ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(379) & ":", ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
        Else
            g.DrawString(globals.lang.names(136), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            ' The date uses the configured format, while the time row always uses the fixed
            ' 24-hour HH:mm:ss.
            g.DrawString(signature.datetime.ToString(globals.config.datetime.currentdateformat()), ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(89), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString(signature.datetime.ToString("HH:mm:ss"), ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(76), ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString(signature.name, ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(199) & ":", ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString(signature.type, ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)
            ypos += linespacingnormal
            g.DrawString(globals.lang.names(379) & ":", ftsmallcaptions, colourandconnect.stdbrushblack, xposColA, ypos)
            g.DrawString(signature.comment, ftsmallvalues, colourandconnect.stdbrushblack, xposColB, ypos)

        End If
        ypos += linespacingnormal
        ypos += linespacingnormal
    End Sub
    ''' <summary>
    ''' The icon is cut from a sprite strip of 15×15 cells: x offset 15 for fail, 30 for pass, and 0
    ''' for any other result. It is drawn 1 px lower to line up with the text, and the caption
    ''' starts 22 px to its right.
    ''' </summary>
    Private Sub drawSignatureStatusIcon(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal signature As optics.classresult.classsignature, ByVal caption As String, ByVal ft As Font)
        Dim xsource As Integer = 0
        If signature.result = optics.classresult.classsignature.signresult.fail Then
            xsource = 15
        ElseIf signature.result = optics.classresult.classsignature.signresult.pass Then
            xsource = 30
        End If
        g.DrawImage(My.Resources.Resources.bm_signatureindicators, New Rectangle(x, y + 1, 15, 15), New Rectangle(xsource, 0, 15, 15), GraphicsUnit.Pixel)
        g.DrawString(caption, ft, colourandconnect.stdbrushblack, x + 22, y)
    End Sub

    ''' <summary>
    ''' When idle time runs out, the menu system is told first, then the form closes as if A were
    ''' pressed.
    ''' </summary>
    Private Sub timerIdleExit_Tick(sender As Object, e As System.EventArgs) Handles timerIdleExit.Tick
        globals.menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
