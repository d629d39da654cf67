<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuServiceToolsRawdata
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
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.labAbsod = New System.Windows.Forms.Label
        Me.labLeveldb = New System.Windows.Forms.Label
        Me.labPolbuf = New System.Windows.Forms.Label
        Me.labCvled = New System.Windows.Forms.Label
        Me.labPhasefreq = New System.Windows.Forms.Label
        Me.labPhaseavg = New System.Windows.Forms.Label
        Me.labPhase = New System.Windows.Forms.Label
        Me.labTppolpcb = New System.Windows.Forms.Label
        Me.labTppolprobe = New System.Windows.Forms.Label
        Me.labMotorv = New System.Windows.Forms.Label
        Me.labMotorfluc = New System.Windows.Forms.Label
        Me.labOd = New System.Windows.Forms.Label
        Me.labOdz = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.timerCollectPol = New System.Windows.Forms.Timer
        Me.labTitle = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 236)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(291, 3)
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
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(27, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 24)
        Me.Label1.Text = "phase:"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(27, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(102, 24)
        Me.Label2.Text = "phaseavg:"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(27, 98)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(102, 24)
        Me.Label3.Text = "phasefreq:"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(27, 124)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(102, 24)
        Me.Label4.Text = "cvled:"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(27, 150)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(102, 24)
        Me.Label5.Text = "polbuf:"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(27, 176)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 24)
        Me.Label6.Text = "leveldb:"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(27, 202)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(102, 24)
        Me.Label7.Text = "absod:"
        '
        'labAbsod
        '
        Me.labAbsod.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labAbsod.ForeColor = System.Drawing.Color.Black
        Me.labAbsod.Location = New System.Drawing.Point(114, 202)
        Me.labAbsod.Name = "labAbsod"
        Me.labAbsod.Size = New System.Drawing.Size(104, 24)
        Me.labAbsod.Text = "-"
        '
        'labLeveldb
        '
        Me.labLeveldb.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labLeveldb.ForeColor = System.Drawing.Color.Black
        Me.labLeveldb.Location = New System.Drawing.Point(114, 176)
        Me.labLeveldb.Name = "labLeveldb"
        Me.labLeveldb.Size = New System.Drawing.Size(104, 24)
        Me.labLeveldb.Text = "-"
        '
        'labPolbuf
        '
        Me.labPolbuf.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labPolbuf.ForeColor = System.Drawing.Color.Black
        Me.labPolbuf.Location = New System.Drawing.Point(114, 150)
        Me.labPolbuf.Name = "labPolbuf"
        Me.labPolbuf.Size = New System.Drawing.Size(104, 24)
        Me.labPolbuf.Text = "-"
        '
        'labCvled
        '
        Me.labCvled.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labCvled.ForeColor = System.Drawing.Color.Black
        Me.labCvled.Location = New System.Drawing.Point(114, 124)
        Me.labCvled.Name = "labCvled"
        Me.labCvled.Size = New System.Drawing.Size(104, 24)
        Me.labCvled.Text = "-"
        '
        'labPhasefreq
        '
        Me.labPhasefreq.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labPhasefreq.ForeColor = System.Drawing.Color.Black
        Me.labPhasefreq.Location = New System.Drawing.Point(114, 98)
        Me.labPhasefreq.Name = "labPhasefreq"
        Me.labPhasefreq.Size = New System.Drawing.Size(104, 24)
        Me.labPhasefreq.Text = "-"
        '
        'labPhaseavg
        '
        Me.labPhaseavg.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labPhaseavg.ForeColor = System.Drawing.Color.Black
        Me.labPhaseavg.Location = New System.Drawing.Point(114, 72)
        Me.labPhaseavg.Name = "labPhaseavg"
        Me.labPhaseavg.Size = New System.Drawing.Size(104, 24)
        Me.labPhaseavg.Text = "-"
        '
        'labPhase
        '
        Me.labPhase.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labPhase.ForeColor = System.Drawing.Color.Black
        Me.labPhase.Location = New System.Drawing.Point(114, 46)
        Me.labPhase.Name = "labPhase"
        Me.labPhase.Size = New System.Drawing.Size(104, 24)
        Me.labPhase.Text = "-"
        '
        'labTppolpcb
        '
        Me.labTppolpcb.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labTppolpcb.ForeColor = System.Drawing.Color.Black
        Me.labTppolpcb.Location = New System.Drawing.Point(351, 176)
        Me.labTppolpcb.Name = "labTppolpcb"
        Me.labTppolpcb.Size = New System.Drawing.Size(112, 24)
        Me.labTppolpcb.Text = "-"
        '
        'labTppolprobe
        '
        Me.labTppolprobe.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labTppolprobe.ForeColor = System.Drawing.Color.Black
        Me.labTppolprobe.Location = New System.Drawing.Point(351, 150)
        Me.labTppolprobe.Name = "labTppolprobe"
        Me.labTppolprobe.Size = New System.Drawing.Size(112, 24)
        Me.labTppolprobe.Text = "-"
        '
        'labMotorv
        '
        Me.labMotorv.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labMotorv.ForeColor = System.Drawing.Color.Black
        Me.labMotorv.Location = New System.Drawing.Point(351, 124)
        Me.labMotorv.Name = "labMotorv"
        Me.labMotorv.Size = New System.Drawing.Size(112, 24)
        Me.labMotorv.Text = "-"
        '
        'labMotorfluc
        '
        Me.labMotorfluc.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labMotorfluc.ForeColor = System.Drawing.Color.Black
        Me.labMotorfluc.Location = New System.Drawing.Point(351, 98)
        Me.labMotorfluc.Name = "labMotorfluc"
        Me.labMotorfluc.Size = New System.Drawing.Size(112, 24)
        Me.labMotorfluc.Text = "-"
        '
        'labOd
        '
        Me.labOd.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labOd.ForeColor = System.Drawing.Color.Black
        Me.labOd.Location = New System.Drawing.Point(351, 72)
        Me.labOd.Name = "labOd"
        Me.labOd.Size = New System.Drawing.Size(112, 24)
        Me.labOd.Text = "-"
        '
        'labOdz
        '
        Me.labOdz.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.labOdz.ForeColor = System.Drawing.Color.Black
        Me.labOdz.Location = New System.Drawing.Point(351, 46)
        Me.labOdz.Name = "labOdz"
        Me.labOdz.Size = New System.Drawing.Size(112, 24)
        Me.labOdz.Text = "-"
        '
        'Label23
        '
        Me.Label23.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label23.ForeColor = System.Drawing.Color.Black
        Me.Label23.Location = New System.Drawing.Point(252, 176)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(83, 24)
        Me.Label23.Text = "tppolpcb:"
        '
        'Label24
        '
        Me.Label24.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label24.ForeColor = System.Drawing.Color.Black
        Me.Label24.Location = New System.Drawing.Point(252, 150)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(83, 24)
        Me.Label24.Text = "tppolprobe:"
        '
        'Label25
        '
        Me.Label25.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label25.ForeColor = System.Drawing.Color.Black
        Me.Label25.Location = New System.Drawing.Point(252, 124)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(83, 24)
        Me.Label25.Text = "motorv:"
        '
        'Label26
        '
        Me.Label26.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label26.ForeColor = System.Drawing.Color.Black
        Me.Label26.Location = New System.Drawing.Point(252, 98)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(83, 24)
        Me.Label26.Text = "motorfluc:"
        '
        'Label27
        '
        Me.Label27.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label27.ForeColor = System.Drawing.Color.Black
        Me.Label27.Location = New System.Drawing.Point(252, 72)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(83, 24)
        Me.Label27.Text = "od%:"
        '
        'Label28
        '
        Me.Label28.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label28.ForeColor = System.Drawing.Color.Black
        Me.Label28.Location = New System.Drawing.Point(252, 46)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(83, 24)
        Me.Label28.Text = "odz:"
        '
        'timerCollectPol
        '
        Me.timerCollectPol.Interval = 500
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 1)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(173, 23)
        Me.labTitle.Text = "Live Raw Data..."
        '
        'MenuServiceToolsRawdata
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.labTppolpcb)
        Me.Controls.Add(Me.labTppolprobe)
        Me.Controls.Add(Me.labMotorv)
        Me.Controls.Add(Me.labMotorfluc)
        Me.Controls.Add(Me.labOd)
        Me.Controls.Add(Me.labOdz)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.Label27)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.labAbsod)
        Me.Controls.Add(Me.labLeveldb)
        Me.Controls.Add(Me.labPolbuf)
        Me.Controls.Add(Me.labCvled)
        Me.Controls.Add(Me.labPhasefreq)
        Me.Controls.Add(Me.labPhaseavg)
        Me.Controls.Add(Me.labPhase)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuServiceToolsRawdata"
        Me.Text = "MenuServiceToolsRawdata"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents labAbsod As System.Windows.Forms.Label
    Friend WithEvents labLeveldb As System.Windows.Forms.Label
    Friend WithEvents labPolbuf As System.Windows.Forms.Label
    Friend WithEvents labCvled As System.Windows.Forms.Label
    Friend WithEvents labPhasefreq As System.Windows.Forms.Label
    Friend WithEvents labPhaseavg As System.Windows.Forms.Label
    Friend WithEvents labPhase As System.Windows.Forms.Label
    Friend WithEvents labTppolpcb As System.Windows.Forms.Label
    Friend WithEvents labTppolprobe As System.Windows.Forms.Label
    Friend WithEvents labMotorv As System.Windows.Forms.Label
    Friend WithEvents labMotorfluc As System.Windows.Forms.Label
    Friend WithEvents labOd As System.Windows.Forms.Label
    Friend WithEvents labOdz As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents timerCollectPol As System.Windows.Forms.Timer
    Friend WithEvents labTitle As System.Windows.Forms.Label
End Class
