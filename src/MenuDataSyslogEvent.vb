' Shows one system-log event on two switchable pages and lets the user read its comment or add
' one. The caller fills the public event fields before showing the form. Load lays out the soft
' buttons and starts the header and idle timers. Keys are routed to the same MouseDown/MouseUp
' handlers as the on-screen soft buttons: MouseUp restores the button colour and then runs that
' button's Click action. Soft key C flips between the event page and the export/comment page. Soft
' key D shows an existing comment, or runs an entry-and-confirm loop that saves a new one through
' globals.syslog. Soft key A, an idle timeout, or a quit request sets DialogResult to OK, which
' closes the form when it is shown modally.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Windows.Forms.Form
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic

Public Class MenuDataSyslogEvent

    'This form is used to display the contents of a single event

    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' The idle timer is set up in Load and kicked on most input. Its Tick closes the form through
    ''' soft key A, and Closing stops it.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Holds the current page, 0 or 1. It selects what drawpage draws and which label soft key C
    ''' shows.
    ''' </summary>
    Private page As Byte = 0

    'variables needed for this form
    Public eventi As Long
    Public eventdate As String
    Public eventtime As String
    Public eventtype As String
    Public eventuser As String
    Public eventtext As String
    ''' <summary>
    ''' The comment has the form "[name,date HH:mm:ss]text", and an empty string means there is no
    ''' comment. drawpage may rewrite this field in place.
    ''' </summary>
    Public eventcomment As String
    ''' <summary>
    ''' Any nonzero value is shown as exported (lang.values(3)). Zero is shown as lang.values(2).
    ''' </summary>
    Public eventexported As Byte

    ''' <summary>
    ''' Set only after addcomment reports success, so the caller can tell whether the log entry was
    ''' changed.
    ''' </summary>
    Public commentchanged As Boolean
    ''' <summary>
    ''' While this is True, the next KeyUp only clears it and fires no button action.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Both timers are stopped so neither can tick against a form that is closing.
    ''' </summary>
    Private Sub MenuDataSyslogEvent_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.timerUpdateHeader.Enabled = False
        Me.timerIdleExit.Enabled = False

    End Sub

    Private Sub MenuDataSyslogEvent_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        g.Dispose()
        globals.layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour
        Me.labTitle.Font = globals.stdfont
        Me.labTitle.Text = globals.lang.names(196)

        ' The form always opens on the event page, whatever page was used last.
        Me.page = 0

        Call screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, Me.labTitle, True, False)
        ' From now on the header bitmap is redrawn on every tick of timerUpdateHeader.
        Me.timerUpdateHeader.Enabled = True

        'start idle timer
        globals.menus.setupIdleExit(Me.timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' A key press only gives the visual "down" state; the action runs on KeyUp. F1 and Escape both
    ''' map to soft key A, and F4 and Enter both map to soft key D.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Select Case e.KeyCode
            Case Keys.F1
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4
                picboxSoftD_MouseDown(sender, Nothing)
            Case Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors KeyDown, so each mapped key triggers its button's Click once, on release.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        globals.menus.kickIdleExit(Me.timerIdleExit)
        If Me.buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4
                    picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            Me.buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' The header timer is stopped before DialogResult is set, so no tick redraws the header while
    ''' the form is closing.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.timerUpdateHeader.Enabled = False
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'do nothing
    End Sub

    ''' <summary>
    ''' Steps page 0 to 1, or 1 to 2 which wraps back to 0, so the form only ever has two pages. The
    ''' body is then redrawn straight away on a temporary Graphics.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.page += CByte(1)
        If Me.page > 1 Then Me.page = 0
        Dim g As Graphics = Me.CreateGraphics
        Me.drawpage(g)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Does one of two things. With no comment yet, it loops text entry and confirmation, then
    ''' saves. With a comment, it shows the comment in a popup. In both cases the form then either
    ''' quits or restarts idle timing.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'if comment already exists: show it
        'if comment does not exist: add comment

        Dim stdstop As Boolean = True
        Dim i As Integer
        Dim exitloop As Boolean
        Dim j As Byte
        Dim text As String = ""
        Dim doneexit As Boolean
        Dim keyrefview As String = ""
        ' Idle exit is paused while the modal dialogs are open. At the end it is either kicked
        ' again or the form closes.
        Me.timerIdleExit.Enabled = False
        ' An empty comment means add mode. A comment can only be added once per event from this
        ' form.
        If Me.eventcomment = "" Then
            exitloop = False
            globals.alphain.title = globals.lang.names(196)
            globals.alphain.caption = globals.lang.names(379) & ":"
            globals.alphain.allowcase = True
            ' Entry is limited to 50 characters. The bracketed user and timestamp prefix is added
            ' on top of that when saving.
            globals.alphain.maxtextlen = 50
            globals.alphain.note = ""
            globals.alphain.text = ""
            ' The outer loop reopens text entry until the user saves, cancels in the popup, or
            ' leaves the entry dialog without Enter.
            Do
                globals.alphain.showdialog()
                ' Only the first showing of the entry dialog allows mixed case. Any later round in
                ' this loop shows it with allowcase False.
                globals.alphain.allowcase = False
                If globals.alphain.action = classalphain.alphainaction.enter Then
                    doneexit = False
                    ' Shows a confirm popup with four keys. Key 2 switches the body between the
                    ' entered comment and the event text, and the key label names the other view.
                    Do
                        text = globals.lang.dialogsnext(619, 1 + 3) & VB.ControlChars.CrLf
                        If doneexit = False Then
                            text &= globals.lang.names(379) & ": " & globals.alphain.text
                            keyrefview = globals.lang.keyrefs(1 + 0) & "," & globals.lang.names(386 + 1) & "," & globals.lang.keyrefs(1 + 17) & "," & globals.lang.keyrefs(1 + 18)
                        Else
                            text &= globals.lang.names(386 + 1) & ": " & eventtext
                            keyrefview = globals.lang.keyrefs(1 + 0) & "," & globals.lang.names(379) & "," & globals.lang.keyrefs(1 + 17) & "," & globals.lang.keyrefs(1 + 18)
                        End If
                        i = globals.msgpopup.showdialog(globals.lang.names(196), text, keyrefview, 10, False, False, False, False, False, False, False)
                        ' stdstop is always True, so Xor flips doneexit on each press of key 2:
                        ' False, then True, then False again.
                        If i = 2 Then doneexit = doneexit Xor stdstop
                    Loop While i = 2
                    ' Results: 4 saves, 1 cancels, and any other result leaves exitloop False, so
                    ' text entry opens again.
                    If i = 4 Then
                        'save comment
                        eventcomment = "[" & globals.users.member(globals.users.loggedin).name & "," & VB.Now.ToString(globals.config.datetime.dateformatstring(0) & " HH:mm:ss") & "]" & globals.alphain.text
                        ' If saving fails, an error is shown and the comment is cleared, so the
                        ' form stays in add mode and commentchanged is not set.
                        If globals.syslog.addcomment(eventi, eventcomment, False) = False Then
                            globals.msgpopup.showdialog(globals.lang.names(196), "An error occured saving the comment.", globals.lang.keyrefsmuli(New Integer() {1 + 0, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                            eventcomment = ""
                        Else
                            commentchanged = True
                        End If
                        exitloop = True
                    ElseIf i = 1 Then
                        'exit with cancel
                        exitloop = True
                    End If
                Else
                    exitloop = True
                End If
            Loop While exitloop = False
        Else
            ' The comment is split at its first "]" so the header and the body sit on separate
            ' lines. If there is no "]", IndexOf gives -1, the first part is empty, and the whole
            ' comment appears after the line break.
            text = Me.eventcomment.Substring(0, Me.eventcomment.IndexOf("]") + 1) & VB.ControlChars.CrLf & Me.eventcomment.Substring(Me.eventcomment.IndexOf("]") + 1)
            j = CByte(globals.msgpopup.showdialog(globals.lang.names(379), text, globals.lang.keyrefsmuli(New Integer() {1 + 0, 0, 0, 0}), 5, False, False, False, False, False, False, False))
        End If
        ' Something reached during the dialogs may have asked for a return to the measurement
        ' display. In that case this form closes itself at once.
        If globals.menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then
            Me.picboxSoftA_Click(Nothing, Nothing)
        Else
            globals.menus.kickIdleExit(Me.timerIdleExit)
        End If
    End Sub
    ''' <summary>
    ''' Friend, and called with Nothing arguments by the key handlers, so it must not use e.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        Me.picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        globals.drawbutton(globals.lang.keyrefs(1 + 0), e.Graphics, Me.picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        Me.picboxSoftB_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Soft key B draws no label, which matches its Click doing nothing.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        Me.picboxSoftC_Click(sender, e)
    End Sub
    ''' <summary>
    ''' The label names the page that pressing C will show, so it changes with page.
    ''' </summary>
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If Me.page = 0 Then
            globals.drawbutton(globals.lang.keyrefs(1 + 2 + 36), e.Graphics, Me.picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        Else
            globals.drawbutton(globals.lang.names(387), e.Graphics, Me.picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        Me.picboxSoftD_Click(sender, e)
    End Sub
    ''' <summary>
    ''' A trailing " *" on the label shows that the event already has a comment, and pressing D will
    ''' show it instead of asking for one.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim text As String
        text = globals.lang.names(379)
        If Me.eventcomment <> "" Then text &= " *"
        globals.drawbutton(text, e.Graphics, Me.picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the shared header bitmap and hands it back to the picture box on each tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        Call colourandconnect.drawHeader(Me.headerbitmap, globals.lang.names(196), False, False) 'menu title
        Me.picboxHeaderInfo.Image = Me.headerbitmap 'put the info into the updated box
    End Sub

    ''' <summary>
    ''' A full repaint clears the form, draws the menu frame, then draws the current page on top.
    ''' </summary>
    Private Sub MenuDataSyslogEvent_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        Call globals.drawmenuframe(e.Graphics, True)
        Me.drawpage(e.Graphics)
    End Sub

    ''' <summary>
    ''' Text is laid out in four columns starting at x = 16, 120, 248 and 352, with rows 38 pixels
    ''' apart from y = 52. Each label is trimmed with "..." to its column width less 8. For example,
    ''' the first column allows 120 - 16 - 8 = 96 pixels.
    ''' </summary>
    Private Sub drawpage(ByRef g As Graphics)
        Dim text As String = ""
        Dim top As Integer = 52
        Dim s1offset As Integer = 16
        Dim s2offset As Integer = 120
        Dim s3offset As Integer = 248
        Dim s4offset As Integer = 352
        Dim rectf As RectangleF

        Using bgbrush As New SolidBrush(Me.BackColor)
            ' Only the body is cleared: from 4 pixels below the header down to 4 pixels above the
            ' footer. This lets it be redrawn on a page change without touching the header or the
            ' soft keys.
            g.FillRectangle(bgbrush, 0, globals.headerheight + 4, 480, globals.screenheight - globals.headerheight - globals.footerheight - 8)
        End Using

        If Me.page = 0 Then
            text = globals.lang.names(136)
            globals.trimstring(g, globals.stdfont, text, "...", s2offset - s1offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s1offset, top)
            g.DrawString(Me.eventdate, globals.stdfont, colourandconnect.stdbrushblack, s2offset, top)

            text = globals.lang.names(89)
            globals.trimstring(g, globals.stdfont, text, "...", s4offset - s3offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s3offset, top)
            g.DrawString(Me.eventtime, globals.stdfont, colourandconnect.stdbrushblack, s4offset, top)
            top += 38

            text = globals.lang.names(200) & ":"
            globals.trimstring(g, globals.stdfont, text, "...", s2offset - s1offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s1offset, top)
            text = Me.eventuser
            globals.trimstring(g, globals.stdfont, text, "...", s3offset - s2offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s2offset, top)

            text = globals.lang.names(199) & ":"
            globals.trimstring(g, globals.stdfont, text, "...", s4offset - s3offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s3offset, top)
            ' The event type uses the narrow font and is not trimmed, so a long value can run past
            ' the right edge.
            g.DrawString(Me.eventtype, globals.stdnarrowfont, colourandconnect.stdbrushblack, s4offset, top)
            top += 38

            text = globals.lang.names(201) & ":"
            globals.trimstring(g, globals.stdfont, text, "...", s2offset - s1offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s1offset, top)

            ' The event text wraps into a box 200 pixels high, spanning from the second column to
            ' 16 pixels short of the form's right edge.
            rectf = New RectangleF(s2offset, top, Me.Width - s2offset - 16, 200)
            globals.DrawStringLeftAlign(g, Me.eventtext, globals.stdnarrowfont, colourandconnect.stdbrushblack, rectf)
        Else
            text = globals.lang.names(376) & ":"
            globals.trimstring(g, globals.stdfont, text, "...", s2offset - s1offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s1offset, top)
            If Me.eventexported <> 0 Then text = globals.lang.values(2 + 1) Else text = globals.lang.values(2 + 0)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s2offset, top)

            ' commentcurrentdate's result is written back into eventcomment itself. The popup from
            ' soft key D therefore shows the same string as this page.
            Me.eventcomment = globals.syslog.commentcurrentdate(Me.eventcomment) 'change the date in the string if needed
            top += 38
            text = globals.lang.names(379) & ":"
            globals.trimstring(g, globals.stdfont, text, "...", s2offset - s1offset - 8)
            g.DrawString(text, globals.stdfont, colourandconnect.stdbrushblack, s1offset, top)

            rectf = New RectangleF(s2offset, top, Me.Width - s2offset - 16, 200)
            ' With no comment, a placeholder value is shown instead. Otherwise the same header and
            ' body split as in soft key D is used.
            If Me.eventcomment = "" Then
                text = globals.lang.values(7 + 0)
            Else
                text = Me.eventcomment.Substring(0, Me.eventcomment.IndexOf("]") + 1) & VB.ControlChars.CrLf & Me.eventcomment.Substring(Me.eventcomment.IndexOf("]") + 1)
            End If
            Call globals.DrawStringLeftAlign(g, text, globals.stdfont, colourandconnect.stdbrushblack, rectf)
        End If
    End Sub

    Private Sub picboxSoftC_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles picboxSoftC.ParentChanged

    End Sub

    ''' <summary>
    ''' On idle timeout, the shared idle action runs first, and then the form closes through the
    ''' same path as soft key A.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        globals.menus.actionIdleExit()
        Me.picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
