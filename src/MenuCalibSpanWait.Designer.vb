<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuCalibSpanWait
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuCalibSpanWait))
        Me.labTitle = New System.Windows.Forms.Label()
        Me.timerUpdateHeader = New System.Windows.Forms.Timer()
        Me.picboxSoftD = New System.Windows.Forms.PictureBox()
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox()
        Me.picboxSoftA = New System.Windows.Forms.PictureBox()
        Me.picboxSoftC = New System.Windows.Forms.PictureBox()
        Me.picboxSoftB = New System.Windows.Forms.PictureBox()
        Me.timerCheckPol = New System.Windows.Forms.Timer()
        Me.BsVertProgressBar1 = New ADP400.BSVertProgressBar()
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox()
        Me.picSpinner = New System.Windows.Forms.PictureBox()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Calibration Menu"
        '
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 236)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(294, 0)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'picboxSoftA
        '
        Me.picboxSoftA.Location = New System.Drawing.Point(0, 236)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(236, 236)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(114, 236)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'timerCheckPol
        '
        Me.timerCheckPol.Interval = 500
        '
        'BsVertProgressBar1
        '
        Me.BsVertProgressBar1.BackColor = System.Drawing.Color.Black
        Me.BsVertProgressBar1.ForeColor = System.Drawing.Color.White
        Me.BsVertProgressBar1.Location = New System.Drawing.Point(450, 51)
        Me.BsVertProgressBar1.maximum = 100.0!
        Me.BsVertProgressBar1.Name = "BsVertProgressBar1"
        Me.BsVertProgressBar1.Size = New System.Drawing.Size(12, 85)
        Me.BsVertProgressBar1.TabIndex = 20
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(202, 98)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(76, 76)
        Me.PictureBoxWait.Visible = False
        '
        'picSpinner
        '
        Me.picSpinner.Image = CType(resources.GetObject("picSpinner.Image"), System.Drawing.Image)
        Me.picSpinner.Location = New System.Drawing.Point(29, 98)
        Me.picSpinner.Name = "picSpinner"
        Me.picSpinner.Size = New System.Drawing.Size(157, 64)
        Me.picSpinner.Visible = False
        '
        'MenuCalibSpanWait
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.picSpinner)
        Me.Controls.Add(Me.PictureBoxWait)
        Me.Controls.Add(Me.BsVertProgressBar1)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuCalibSpanWait"
        Me.Text = "MenuCalibSpanWait"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents BsVertProgressBar1 As ADP400.BSVertProgressBar
    Friend WithEvents timerCheckPol As System.Windows.Forms.Timer
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
    Friend WithEvents picSpinner As System.Windows.Forms.PictureBox
End Class
