<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuServiceToolsPeltiercheck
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuServiceToolsPeltiercheck))
        Me.labTitle = New System.Windows.Forms.Label
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.labProgress = New System.Windows.Forms.Label
        Me.panelProgress = New System.Windows.Forms.Panel
        Me.bsprogressbar = New ADP400.BSProgressBar
        Me.timerCheckProgress = New System.Windows.Forms.Timer
        Me.panelResultsA = New System.Windows.Forms.Panel
        Me.labFaults = New System.Windows.Forms.Label
        Me.labResult = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.labSec10below = New System.Windows.Forms.Label
        Me.labDriveDiff = New System.Windows.Forms.Label
        Me.labNoisetcont = New System.Windows.Forms.Label
        Me.labNoiseSPARE1 = New System.Windows.Forms.Label
        Me.panelResultsB = New System.Windows.Forms.Panel
        Me.labResultsB = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.panelProgress.SuspendLayout()
        Me.panelResultsA.SuspendLayout()
        Me.panelResultsB.SuspendLayout()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Peltier Check"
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
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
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
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 16.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(104, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(351, 28)
        Me.Label1.Text = "Please wait..."
        '
        'labProgress
        '
        Me.labProgress.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labProgress.ForeColor = System.Drawing.Color.Black
        Me.labProgress.Location = New System.Drawing.Point(104, 68)
        Me.labProgress.Name = "labProgress"
        Me.labProgress.Size = New System.Drawing.Size(367, 29)
        Me.labProgress.Text = "Waiting to reach tick."
        '
        'panelProgress
        '
        Me.panelProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelProgress.Controls.Add(Me.labProgress)
        Me.panelProgress.Controls.Add(Me.bsprogressbar)
        Me.panelProgress.Controls.Add(Me.Label1)
        Me.panelProgress.Controls.Add(Me.PictureBoxWait)
        Me.panelProgress.Location = New System.Drawing.Point(0, 40)
        Me.panelProgress.Name = "panelProgress"
        Me.panelProgress.Size = New System.Drawing.Size(474, 174)
        Me.panelProgress.Visible = False
        '
        'bsprogressbar
        '
        Me.bsprogressbar.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.bsprogressbar.ForeColor = System.Drawing.Color.Black
        Me.bsprogressbar.Location = New System.Drawing.Point(104, 110)
        Me.bsprogressbar.maximum = 100
        Me.bsprogressbar.Name = "bsprogressbar"
        Me.bsprogressbar.Size = New System.Drawing.Size(278, 14)
        Me.bsprogressbar.TabIndex = 11
        '
        'timerCheckProgress
        '
        Me.timerCheckProgress.Enabled = True
        '
        'panelResultsA
        '
        Me.panelResultsA.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelResultsA.Controls.Add(Me.labFaults)
        Me.panelResultsA.Controls.Add(Me.labResult)
        Me.panelResultsA.Controls.Add(Me.Label2)
        Me.panelResultsA.Location = New System.Drawing.Point(0, 280)
        Me.panelResultsA.Name = "panelResultsA"
        Me.panelResultsA.Size = New System.Drawing.Size(474, 174)
        '
        'labFaults
        '
        Me.labFaults.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labFaults.ForeColor = System.Drawing.Color.Black
        Me.labFaults.Location = New System.Drawing.Point(97, 39)
        Me.labFaults.Name = "labFaults"
        Me.labFaults.Size = New System.Drawing.Size(367, 135)
        Me.labFaults.Text = "Failed to reach 20, drive limited."
        '
        'labResult
        '
        Me.labResult.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.labResult.ForeColor = System.Drawing.Color.Black
        Me.labResult.Location = New System.Drawing.Point(97, 10)
        Me.labResult.Name = "labResult"
        Me.labResult.Size = New System.Drawing.Size(70, 29)
        Me.labResult.Text = "Pass"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(20, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 29)
        Me.Label2.Text = "Result:"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(20, 39)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(166, 29)
        Me.Label3.Text = "Noise on SPARE1:"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(20, 70)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(166, 29)
        Me.Label4.Text = "Noise on tcont:"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(20, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(166, 29)
        Me.Label5.Text = "Drive Voltage diff:"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(20, 132)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(166, 29)
        Me.Label6.Text = "Secs to 10 below:"
        '
        'labSec10below
        '
        Me.labSec10below.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labSec10below.ForeColor = System.Drawing.Color.Black
        Me.labSec10below.Location = New System.Drawing.Point(192, 132)
        Me.labSec10below.Name = "labSec10below"
        Me.labSec10below.Size = New System.Drawing.Size(254, 29)
        Me.labSec10below.Text = "Secs to 10 below:"
        '
        'labDriveDiff
        '
        Me.labDriveDiff.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDriveDiff.ForeColor = System.Drawing.Color.Black
        Me.labDriveDiff.Location = New System.Drawing.Point(192, 101)
        Me.labDriveDiff.Name = "labDriveDiff"
        Me.labDriveDiff.Size = New System.Drawing.Size(254, 29)
        Me.labDriveDiff.Text = "Drive Voltage diff:"
        '
        'labNoisetcont
        '
        Me.labNoisetcont.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labNoisetcont.ForeColor = System.Drawing.Color.Black
        Me.labNoisetcont.Location = New System.Drawing.Point(192, 70)
        Me.labNoisetcont.Name = "labNoisetcont"
        Me.labNoisetcont.Size = New System.Drawing.Size(254, 29)
        Me.labNoisetcont.Text = "Noise on tcont:"
        '
        'labNoiseSPARE1
        '
        Me.labNoiseSPARE1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labNoiseSPARE1.ForeColor = System.Drawing.Color.Black
        Me.labNoiseSPARE1.Location = New System.Drawing.Point(192, 39)
        Me.labNoiseSPARE1.Name = "labNoiseSPARE1"
        Me.labNoiseSPARE1.Size = New System.Drawing.Size(254, 29)
        Me.labNoiseSPARE1.Text = "Noise on SPARE1:"
        '
        'panelResultsB
        '
        Me.panelResultsB.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelResultsB.Controls.Add(Me.labResultsB)
        Me.panelResultsB.Controls.Add(Me.Label8)
        Me.panelResultsB.Controls.Add(Me.Label3)
        Me.panelResultsB.Controls.Add(Me.labSec10below)
        Me.panelResultsB.Controls.Add(Me.Label4)
        Me.panelResultsB.Controls.Add(Me.labDriveDiff)
        Me.panelResultsB.Controls.Add(Me.Label5)
        Me.panelResultsB.Controls.Add(Me.labNoisetcont)
        Me.panelResultsB.Controls.Add(Me.Label6)
        Me.panelResultsB.Controls.Add(Me.labNoiseSPARE1)
        Me.panelResultsB.Location = New System.Drawing.Point(500, 280)
        Me.panelResultsB.Name = "panelResultsB"
        Me.panelResultsB.Size = New System.Drawing.Size(474, 174)
        '
        'labResultsB
        '
        Me.labResultsB.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.labResultsB.ForeColor = System.Drawing.Color.Black
        Me.labResultsB.Location = New System.Drawing.Point(101, 10)
        Me.labResultsB.Name = "labResultsB"
        Me.labResultsB.Size = New System.Drawing.Size(70, 29)
        Me.labResultsB.Text = "Pass"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(20, 10)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 29)
        Me.Label8.Text = "Result:"
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(26, 31)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(73, 73)
        Me.PictureBoxWait.Visible = False
        '
        'MenuServiceToolsPeltiercheck
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(1148, 653)
        Me.ControlBox = False
        Me.Controls.Add(Me.panelResultsB)
        Me.Controls.Add(Me.panelResultsA)
        Me.Controls.Add(Me.panelProgress)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuServiceToolsPeltiercheck"
        Me.Text = "MenuServiceToolsPeltiercheck"
        Me.panelProgress.ResumeLayout(False)
        Me.panelResultsA.ResumeLayout(False)
        Me.panelResultsB.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents bsprogressbar As ADP400.BSProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents labProgress As System.Windows.Forms.Label
    Friend WithEvents panelProgress As System.Windows.Forms.Panel
    Friend WithEvents timerCheckProgress As System.Windows.Forms.Timer
    Friend WithEvents panelResultsA As System.Windows.Forms.Panel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents labResult As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents labSec10below As System.Windows.Forms.Label
    Friend WithEvents labDriveDiff As System.Windows.Forms.Label
    Friend WithEvents labNoisetcont As System.Windows.Forms.Label
    Friend WithEvents labNoiseSPARE1 As System.Windows.Forms.Label
    Friend WithEvents labFaults As System.Windows.Forms.Label
    Friend WithEvents panelResultsB As System.Windows.Forms.Panel
    Friend WithEvents labResultsB As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
End Class
