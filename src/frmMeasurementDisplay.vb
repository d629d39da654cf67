' Runs a borderless 480x272 measurement screen with four soft-key picture boxes along the bottom,
' a header strip, timers, hidden popups and progress bars. Load starts the polarisation
' measurement thread, raises the global measurementdisplayactive flag, colours the soft keys and
' calls formReturning; Closed lowers the flag. KeyDown and KeyUp translate function keys, and
' letters that depend on the user's protection level, into calls to the MouseDown and MouseUp
' handlers of soft keys A to D. swSinceReturned, keyuplockout, timerKeydown and softKeyDown carry
' state between the two key events.
Imports System.Data.SqlServerCe

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMeasurementDisplay))
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerKeydown = New System.Windows.Forms.Timer
        Me.timerBackgroundTasksOneSecond = New System.Windows.Forms.Timer
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.labTitle = New System.Windows.Forms.Label
        Me.TimerHalfSecond = New System.Windows.Forms.Timer
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.picPopup = New System.Windows.Forms.PictureBox
        Me.picExporting = New System.Windows.Forms.PictureBox
        Me.BsProgressBar = New ADP400.BSProgressBar
        Me.BsVertProgressBar1 = New ADP400.BSVertProgressBar
        Me.SuspendLayout()
        '
        'picboxSoftA
        '
        Me.picboxSoftA.BackColor = System.Drawing.Color.MidnightBlue
        Me.picboxSoftA.Location = New System.Drawing.Point(0, 246)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'timerKeydown
        '
        Me.timerKeydown.Interval = 2000
        '
        'timerBackgroundTasksOneSecond
        '
        Me.timerBackgroundTasksOneSecond.Enabled = True
        Me.timerBackgroundTasksOneSecond.Interval = 1000
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(294, 0)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(114, 246)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(236, 246)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 246)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Measurement Display"
        '
        'TimerHalfSecond
        '
        Me.TimerHalfSecond.Interval = 333
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(40, 92)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(73, 73)
        Me.PictureBoxWait.Visible = False
        '
        'picPopup
        '
        Me.picPopup.BackColor = System.Drawing.Color.Gray
        Me.picPopup.Location = New System.Drawing.Point(85, 119)
        Me.picPopup.Name = "picPopup"
        Me.picPopup.Size = New System.Drawing.Size(310, 35)
        Me.picPopup.Visible = False
        '
        'picExporting
        '
        Me.picExporting.BackColor = System.Drawing.Color.Gray
        Me.picExporting.Location = New System.Drawing.Point(40, 92)
        Me.picExporting.Name = "picExporting"
        Me.picExporting.Size = New System.Drawing.Size(400, 88)
        Me.picExporting.Visible = False
        '
        'BsProgressBar
        '
        Me.BsProgressBar.Location = New System.Drawing.Point(268, 61)
        Me.BsProgressBar.Name = "BsProgressBar"
        Me.BsProgressBar.Size = New System.Drawing.Size(154, 15)
        Me.BsProgressBar.TabIndex = 25
        Me.BsProgressBar.Visible = False
        '
        'BsVertProgressBar1
        '
        Me.BsVertProgressBar1.BackColor = System.Drawing.Color.Black
        Me.BsVertProgressBar1.ForeColor = System.Drawing.Color.White
        Me.BsVertProgressBar1.Location = New System.Drawing.Point(450, 54)
        Me.BsVertProgressBar1.maximum = 100.0!
        Me.BsVertProgressBar1.Name = "BsVertProgressBar1"
        Me.BsVertProgressBar1.Size = New System.Drawing.Size(12, 85)
        Me.BsVertProgressBar1.TabIndex = 18
        '
        'frmMeasurementDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBoxWait)
        Me.Controls.Add(Me.picExporting)
        Me.Controls.Add(Me.picPopup)
        Me.Controls.Add(Me.BsProgressBar)
        Me.Controls.Add(Me.BsVertProgressBar1)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMeasurementDisplay"
        Me.Text = "Measurement Display"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Interval is 2000 ms. KeyDown enables it for the Left key and KeyUp disables it; while it is
    ''' enabled, KeyDown ignores every key.
    ''' </summary>
    Friend WithEvents timerKeydown As System.Windows.Forms.Timer
    ''' <summary>
    ''' Enabled at design time, so it ticks once a second from creation.
    ''' </summary>
    Friend WithEvents timerBackgroundTasksOneSecond As System.Windows.Forms.Timer
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents TimerHalfSecond As System.Windows.Forms.Timer
    Friend WithEvents BsVertProgressBar1 As BSVertProgressBar
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
    Friend WithEvents BsProgressBar As BSProgressBar
    Friend WithEvents picPopup As System.Windows.Forms.PictureBox
    Friend WithEvents picExporting As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' A pen width of 0 draws lines one pixel wide.
    ''' </summary>
    Private blackpen As New Pen(Color.Black, 0)
    Private cyanpen As New Pen(Color.Cyan, 0)
    Private gpicsplot As Graphics                               'graphic for the polarisation sensor plot
    Private gform As Graphics = Me.CreateGraphics()             'graphic to draw on the frmMeasurementDisplay
    Friend softKeyDown As String                                'used for recognizing combinations of two keys pressed together

    Private headerupdatesw As New Stopwatch
    ''' <summary>
    ''' VB array bounds are upper bounds, so this array and softKeyColours each hold five elements,
    ''' indexed 0 to 4.
    ''' </summary>
    Private softKeys(4) As String
    Private picboxSoftA_Tag As String = ""
    Private picboxSoftB_Tag As String = ""
    Private picboxSoftC_Tag As String = ""
    Private picboxSoftD_Tag As String = ""
    Private softKeyColours(4) As Color

    ''' <summary>
    ''' Holds one of the three ONDISPLAY constants below, numbered 1 to 3.
    ''' </summary>
    Private ondisplay As Integer                                'flag indicating which part of an instrument reset process the form is on
    Private Const ONDISPLAY_LOWERPRESSER As Integer = 1
    Private Const ONDISPLAY_STABILISING As Integer = 2
    Private Const ONDISPLAY_RESULT As Integer = 3
    Private lastkeypressdate As Date                            'used to detect functions forgotten and left showing on the display
    Private lastpressermove As Date
    ''' <summary>
    ''' Matches the 480 px form width; Load gives picboxHeaderInfo the same bounds.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    Private bmmeasbuff As New Bitmap(480, 190)
    ''' <summary>
    ''' Drawing through gmeasbuff goes into the 480x190 bmmeasbuff bitmap, not onto the screen.
    ''' </summary>
    Private gmeasbuff As Graphics = Graphics.FromImage(bmmeasbuff)
    ''' <summary>
    ''' KeyDown reads this to reject soft key A presses that arrive less than a second apart.
    ''' </summary>
    Private swSinceReturned As New Stopwatch
    ''' <summary>
    ''' Set when KeyDown rejects a soft key A press, so KeyUp skips the matching MouseUp.
    ''' </summary>
    Private keyuplockout As Boolean = False
    Private showCFRData As Boolean = False
    Public formAway As Boolean = False   'if the form is showing a dialogue or other and is away
    Public formHome As Boolean = True    'if the form isn't showing a dialogue etc
    '========================================================================
    'form constructor
    '========================================================================
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub frmMeasurementDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The header picture box spans the full width, and the plain title label is hidden.
        picboxHeaderInfo.SetBounds(0, 0, 480, headerheight)   'the header bitmap holds title and info
        labTitle.Visible = False
        ' The measurement thread is started before the active flag is raised.
        polsensor.pol.start()   'measurement thread
        globals.measurementdisplayactive = True
        setsoftkeybackcolour()
        formReturning(True)
    End Sub

    Private Sub frmMeasurementDisplay_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        globals.measurementdisplayactive = False
    End Sub

    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        lastkeypressdate = Now()  'time is used to detect if functions are being left dormant and should be closed
        'if the form timer is running don't call the form button events or we get two form sequences happening at once
        If timerKeydown.Enabled = False Then
            ' F1 always maps to soft key A; Z also does below cfr level, and Space does at exactly
            ' cfr level. At cfr level, Z maps to soft key B instead, and Enter is no longer used.
            If e.KeyCode = Windows.Forms.Keys.F1 Or (globals.users.protectionlevel < classusers.protectionlevels.cfr And e.KeyCode = Keys.Z) Or (globals.users.protectionlevel = classusers.protectionlevels.cfr And e.KeyCode = Keys.Space) Then
                ' For example, a press 400 ms after the last restart restarts the stopwatch again,
                ' so the next accepted press must come a full second later.
                If swSinceReturned.ElapsedMilliseconds < 1000 Then  'stop button presses getting through when lots going on
                    swSinceReturned.Reset()
                    swSinceReturned.Start()
                    keyuplockout = True
                Else
                    Call picboxSoftA_MouseDown(Nothing, Nothing)
                    keyuplockout = False
                End If
            ElseIf e.KeyCode = Windows.Forms.Keys.F2 Or (globals.users.protectionlevel < classusers.protectionlevels.cfr And e.KeyCode = Keys.Enter) Or (globals.users.protectionlevel = classusers.protectionlevels.cfr And e.KeyCode = Keys.Z) Then
                Call picboxSoftB_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Windows.Forms.Keys.F3 Then
                Call picboxSoftC_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Windows.Forms.Keys.F4 Or e.KeyCode = Keys.Escape Then
                Call picboxSoftD_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Windows.Forms.Keys.Left And globals.instrument.cfrenabled Then
                softKeyDown = "LEFT"
                timerKeydown.Enabled = True
            End If
        End If
    End Sub

    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        ' Background tasks are paused while the key is handled and resumed at the end of this
        ' handler.
        backgroundtasksenabled(False)

        If e.KeyCode = Windows.Forms.Keys.F1 Or (globals.users.protectionlevel < classusers.protectionlevels.cfr And e.KeyCode = Keys.Z) Or (globals.users.protectionlevel = classusers.protectionlevels.cfr And e.KeyCode = Keys.Space) Then
            ' Releases the key A press only if KeyDown accepted it.
            If Not keyuplockout Then Call picboxSoftA_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Windows.Forms.Keys.F2 Or (globals.users.protectionlevel < classusers.protectionlevels.cfr And e.KeyCode = Keys.Enter) Or (globals.users.protectionlevel = classusers.protectionlevels.cfr And e.KeyCode = Keys.Z) Then
            Call picboxSoftB_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Windows.Forms.Keys.F3 Then
            Call picboxSoftC_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Windows.Forms.Keys.F4 Or e.KeyCode = Keys.Escape Then
            Call picboxSoftD_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Keys.Left And globals.instrument.cfrenabled Then
            softKeyDown = "LEFT"
            timerKeydown.Enabled = False
        ElseIf e.KeyCode = Keys.Right Then
            ' Right toggles showCFRData at any protection level.
            showCFRData = Not showCFRData
        ElseIf (e.KeyCode = Keys.D1 Or e.KeyCode = Keys.NumPad1) And globals.users.protectionlevel < classusers.protectionlevels.cfr Then
            polsensor.pol.clearbuffertimers()
            Call drawMeasDisp(gform, True)
        ElseIf globals.config.service.emulatedpol AndAlso (e.KeyCode = Keys.D9 Or e.KeyCode = Keys.NumPad9) Then
            ' Only with an emulated sensor: Rnd returns a value in [0, 1), so phaseavg becomes a
            ' random value in [0, 60) before the redraw.
            polsensor.pol.phaseavg = Rnd() * 60
            polsensor.pol.clearbuffertimers()
            Call drawMeasDisp(gform, True)
        End If
        backgroundtasksenabled(True)
    End Sub
End Class
