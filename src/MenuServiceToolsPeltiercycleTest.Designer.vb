Imports O2S.Components.PDF4NET
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuServiceToolsPeltiercycleTest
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuServiceToolsPeltiercycleTest))
        Me.panelProgress = New System.Windows.Forms.Panel
        Me.labCycleCount = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.bsprogressbar = New ADP400.BSProgressBar
        Me.labProgress = New System.Windows.Forms.Label
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.panelResultsB = New System.Windows.Forms.Panel
        Me.labResultsB = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.labSample20To20 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.labMinsTo20 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.labSample20To70 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.labMinsTo70 = New System.Windows.Forms.Label
        Me.panelResultsA = New System.Windows.Forms.Panel
        Me.labFaults = New System.Windows.Forms.Label
        Me.labResult = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.labTitle = New System.Windows.Forms.Label
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.timerCheckProgress = New System.Windows.Forms.Timer
        Me.panelProgress.SuspendLayout()
        Me.panelResultsB.SuspendLayout()
        Me.panelResultsA.SuspendLayout()
        Me.SuspendLayout()
        '
        'panelProgress
        '
        Me.panelProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelProgress.Controls.Add(Me.labCycleCount)
        Me.panelProgress.Controls.Add(Me.Label1)
        Me.panelProgress.Controls.Add(Me.bsprogressbar)
        Me.panelProgress.Controls.Add(Me.labProgress)
        Me.panelProgress.Controls.Add(Me.PictureBoxWait)
        Me.panelProgress.Location = New System.Drawing.Point(0, 43)
        Me.panelProgress.Name = "panelProgress"
        Me.panelProgress.Size = New System.Drawing.Size(480, 174)
        '
        'labCycleCount
        '
        Me.labCycleCount.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCycleCount.Location = New System.Drawing.Point(124, 64)
        Me.labCycleCount.Name = "labCycleCount"
        Me.labCycleCount.Size = New System.Drawing.Size(221, 28)
        Me.labCycleCount.Text = "Cycle Count: 1 of 1"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 16.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(110, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(351, 28)
        Me.Label1.Text = "Please wait..."
        '
        'bsprogressbar
        '
        Me.bsprogressbar.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.bsprogressbar.ForeColor = System.Drawing.Color.Black
        Me.bsprogressbar.Location = New System.Drawing.Point(122, 136)
        Me.bsprogressbar.maximum = CType(100, Single)
        Me.bsprogressbar.Name = "bsprogressbar"
        Me.bsprogressbar.Size = New System.Drawing.Size(278, 14)
        Me.bsprogressbar.TabIndex = 15
        '
        'labProgress
        '
        Me.labProgress.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labProgress.ForeColor = System.Drawing.Color.Black
        Me.labProgress.Location = New System.Drawing.Point(122, 94)
        Me.labProgress.Name = "labProgress"
        Me.labProgress.Size = New System.Drawing.Size(359, 28)
        Me.labProgress.Text = "Waiting to reach tick."
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(11, 8)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(73, 73)
        Me.PictureBoxWait.Visible = False
        '
        'panelResultsB
        '
        Me.panelResultsB.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelResultsB.Controls.Add(Me.labResultsB)
        Me.panelResultsB.Controls.Add(Me.Label8)
        Me.panelResultsB.Controls.Add(Me.Label3)
        Me.panelResultsB.Controls.Add(Me.labSample20To20)
        Me.panelResultsB.Controls.Add(Me.Label4)
        Me.panelResultsB.Controls.Add(Me.labMinsTo20)
        Me.panelResultsB.Controls.Add(Me.Label5)
        Me.panelResultsB.Controls.Add(Me.labSample20To70)
        Me.panelResultsB.Controls.Add(Me.Label6)
        Me.panelResultsB.Controls.Add(Me.labMinsTo70)
        Me.panelResultsB.Location = New System.Drawing.Point(508, 313)
        Me.panelResultsB.Name = "panelResultsB"
        Me.panelResultsB.Size = New System.Drawing.Size(480, 174)
        '
        'labResultsB
        '
        Me.labResultsB.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.labResultsB.ForeColor = System.Drawing.Color.Black
        Me.labResultsB.Location = New System.Drawing.Point(97, 10)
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
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(20, 39)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(235, 29)
        Me.Label3.Text = "Minutes to 70:"
        '
        'labSample20To20
        '
        Me.labSample20To20.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labSample20To20.ForeColor = System.Drawing.Color.Black
        Me.labSample20To20.Location = New System.Drawing.Point(261, 132)
        Me.labSample20To20.Name = "labSample20To20"
        Me.labSample20To20.Size = New System.Drawing.Size(185, 29)
        Me.labSample20To20.Text = "labSample20To20"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(20, 70)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(235, 29)
        Me.Label4.Text = "Sample at 20 to 70 'C (m):"
        '
        'labMinsTo20
        '
        Me.labMinsTo20.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labMinsTo20.ForeColor = System.Drawing.Color.Black
        Me.labMinsTo20.Location = New System.Drawing.Point(261, 101)
        Me.labMinsTo20.Name = "labMinsTo20"
        Me.labMinsTo20.Size = New System.Drawing.Size(185, 29)
        Me.labMinsTo20.Text = "labMinsTo20"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(20, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(235, 29)
        Me.Label5.Text = "Minutes back to 20'C:"
        '
        'labSample20To70
        '
        Me.labSample20To70.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labSample20To70.ForeColor = System.Drawing.Color.Black
        Me.labSample20To70.Location = New System.Drawing.Point(261, 70)
        Me.labSample20To70.Name = "labSample20To70"
        Me.labSample20To70.Size = New System.Drawing.Size(185, 29)
        Me.labSample20To70.Text = "labSample20To70"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(20, 132)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(235, 29)
        Me.Label6.Text = "Sample at 20 to 20'C (s):"
        '
        'labMinsTo70
        '
        Me.labMinsTo70.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labMinsTo70.ForeColor = System.Drawing.Color.Black
        Me.labMinsTo70.Location = New System.Drawing.Point(261, 39)
        Me.labMinsTo70.Name = "labMinsTo70"
        Me.labMinsTo70.Size = New System.Drawing.Size(185, 29)
        Me.labMinsTo70.Text = "labMinsTo70"
        '
        'panelResultsA
        '
        Me.panelResultsA.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelResultsA.Controls.Add(Me.labFaults)
        Me.panelResultsA.Controls.Add(Me.labResult)
        Me.panelResultsA.Controls.Add(Me.Label2)
        Me.panelResultsA.Location = New System.Drawing.Point(8, 313)
        Me.panelResultsA.Name = "panelResultsA"
        Me.panelResultsA.Size = New System.Drawing.Size(480, 174)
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
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Peltier Cycle Test"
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
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Interval = 1000
        '
        'MenuServiceToolsPeltiercycleTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1037, 560)
        Me.ControlBox = False
        Me.Controls.Add(Me.panelProgress)
        Me.Controls.Add(Me.panelResultsB)
        Me.Controls.Add(Me.panelResultsA)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuServiceToolsPeltiercycleTest"
        Me.Text = "frm"
        Me.panelProgress.ResumeLayout(False)
        Me.panelResultsB.ResumeLayout(False)
        Me.panelResultsA.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panelProgress As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bsprogressbar As ADP400.BSProgressBar
    Friend WithEvents labProgress As System.Windows.Forms.Label
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
    Friend WithEvents panelResultsB As System.Windows.Forms.Panel
    Friend WithEvents labResultsB As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents labSample20To20 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents labMinsTo20 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents labSample20To70 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents labMinsTo70 As System.Windows.Forms.Label
    Friend WithEvents panelResultsA As System.Windows.Forms.Panel
    Friend WithEvents labFaults As System.Windows.Forms.Label
    Friend WithEvents labResult As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents timerCheckProgress As System.Windows.Forms.Timer
    Friend WithEvents labCycleCount As System.Windows.Forms.Label
End Class
