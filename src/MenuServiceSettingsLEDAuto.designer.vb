<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuServiceSettingsLEDAuto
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuServiceSettingsLEDAuto))
        Me.labTitle = New System.Windows.Forms.Label
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.timerCollectProgressData = New System.Windows.Forms.Timer
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.labResult = New System.Windows.Forms.Label
        Me.labLEDCurrent = New System.Windows.Forms.Label
        Me.labActualOD = New System.Windows.Forms.Label
        Me.labAimABSOD = New System.Windows.Forms.Label
        Me.panelResults = New System.Windows.Forms.Panel
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.BsProgressBar1 = New ADP400.BSProgressBar
        Me.panelResults.SuspendLayout()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Auto Setting LED"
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
        'timerCollectProgressData
        '
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(32, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(172, 31)
        Me.Label1.Text = "Aim absod:"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(32, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(172, 31)
        Me.Label2.Text = "Actual absod:"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(32, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(172, 31)
        Me.Label3.Text = "New LED Current:"
        '
        'labResult
        '
        Me.labResult.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.labResult.ForeColor = System.Drawing.Color.Black
        Me.labResult.Location = New System.Drawing.Point(0, 0)
        Me.labResult.Name = "labResult"
        Me.labResult.Size = New System.Drawing.Size(186, 31)
        Me.labResult.Text = "LED Setup Result"
        '
        'labLEDCurrent
        '
        Me.labLEDCurrent.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labLEDCurrent.ForeColor = System.Drawing.Color.Black
        Me.labLEDCurrent.Location = New System.Drawing.Point(218, 93)
        Me.labLEDCurrent.Name = "labLEDCurrent"
        Me.labLEDCurrent.Size = New System.Drawing.Size(172, 31)
        Me.labLEDCurrent.Text = "132"
        '
        'labActualOD
        '
        Me.labActualOD.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labActualOD.ForeColor = System.Drawing.Color.Black
        Me.labActualOD.Location = New System.Drawing.Point(218, 62)
        Me.labActualOD.Name = "labActualOD"
        Me.labActualOD.Size = New System.Drawing.Size(172, 31)
        Me.labActualOD.Text = "0.5123"
        '
        'labAimABSOD
        '
        Me.labAimABSOD.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labAimABSOD.ForeColor = System.Drawing.Color.Black
        Me.labAimABSOD.Location = New System.Drawing.Point(218, 31)
        Me.labAimABSOD.Name = "labAimABSOD"
        Me.labAimABSOD.Size = New System.Drawing.Size(172, 31)
        Me.labAimABSOD.Text = "0.5"
        '
        'panelResults
        '
        Me.panelResults.Controls.Add(Me.PictureBoxWait)
        Me.panelResults.Controls.Add(Me.labResult)
        Me.panelResults.Controls.Add(Me.Label1)
        Me.panelResults.Controls.Add(Me.labActualOD)
        Me.panelResults.Controls.Add(Me.Label2)
        Me.panelResults.Controls.Add(Me.labAimABSOD)
        Me.panelResults.Controls.Add(Me.Label3)
        Me.panelResults.Controls.Add(Me.labLEDCurrent)
        Me.panelResults.Location = New System.Drawing.Point(18, 53)
        Me.panelResults.Name = "panelResults"
        Me.panelResults.Size = New System.Drawing.Size(431, 143)
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(329, 17)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(73, 73)
        Me.PictureBoxWait.Visible = False
        '
        'BsProgressBar1
        '
        Me.BsProgressBar1.BackColor = System.Drawing.Color.White
        Me.BsProgressBar1.ForeColor = System.Drawing.Color.Black
        Me.BsProgressBar1.Location = New System.Drawing.Point(47, 179)
        Me.BsProgressBar1.maximum = 32.0!
        Me.BsProgressBar1.Name = "BsProgressBar1"
        Me.BsProgressBar1.Size = New System.Drawing.Size(243, 22)
        Me.BsProgressBar1.TabIndex = 18
        '
        'MenuServiceSettingsLEDAuto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.BsProgressBar1)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.panelResults)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuServiceSettingsLEDAuto"
        Me.Text = "MenuServiceSettingsLEDAuto"
        Me.panelResults.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents timerCollectProgressData As System.Windows.Forms.Timer
    Friend WithEvents BsProgressBar1 As ADP400.BSProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents labResult As System.Windows.Forms.Label
    Friend WithEvents labLEDCurrent As System.Windows.Forms.Label
    Friend WithEvents labActualOD As System.Windows.Forms.Label
    Friend WithEvents labAimABSOD As System.Windows.Forms.Label
    Friend WithEvents panelResults As System.Windows.Forms.Panel
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
End Class
