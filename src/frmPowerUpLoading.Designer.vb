<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPowerUpLoading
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
        Me.timerProgress = New System.Windows.Forms.Timer
        Me.timerSpinner = New System.Windows.Forms.Timer
        Me.labSoftwareData = New System.Windows.Forms.Label
        Me.labStatus = New System.Windows.Forms.Label
        Me.BsProgressBar = New ADP400.BSProgressBar
        Me.labCopyright = New System.Windows.Forms.Label
        Me.picLogo = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'timerSpinner
        '
        Me.timerSpinner.Enabled = True
        Me.timerSpinner.Interval = 250
        '
        'labSoftwareData
        '
        Me.labSoftwareData.ForeColor = System.Drawing.Color.DimGray
        Me.labSoftwareData.Location = New System.Drawing.Point(16, 213)
        Me.labSoftwareData.Name = "labSoftwareData"
        Me.labSoftwareData.Size = New System.Drawing.Size(448, 18)
        Me.labSoftwareData.Text = "Label2"
        Me.labSoftwareData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labStatus
        '
        Me.labStatus.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStatus.ForeColor = System.Drawing.Color.White
        Me.labStatus.Location = New System.Drawing.Point(79, 142)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(327, 32)
        Me.labStatus.Text = "Please wait, loading..."
        '
        'BsProgressBar
        '
        Me.BsProgressBar.BackColor = System.Drawing.Color.Black
        Me.BsProgressBar.ForeColor = System.Drawing.Color.White
        Me.BsProgressBar.Location = New System.Drawing.Point(51, 180)
        Me.BsProgressBar.maximum = CType(100, Single)
        Me.BsProgressBar.Name = "BsProgressBar"
        Me.BsProgressBar.Size = New System.Drawing.Size(379, 15)
        Me.BsProgressBar.TabIndex = 1
        '
        'labCopyright
        '
        Me.labCopyright.ForeColor = System.Drawing.Color.DimGray
        Me.labCopyright.Location = New System.Drawing.Point(16, 241)
        Me.labCopyright.Name = "labCopyright"
        Me.labCopyright.Size = New System.Drawing.Size(448, 18)
        Me.labCopyright.Text = "© 2017-2025 Jaltelio Inc. or one of its subsidiaries"
        Me.labCopyright.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'picLogo
        '
        Me.picLogo.Location = New System.Drawing.Point(51, 71)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(242, 58)
        '
        'frmPowerUpLoading
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.labCopyright)
        Me.Controls.Add(Me.labSoftwareData)
        Me.Controls.Add(Me.BsProgressBar)
        Me.Controls.Add(Me.labStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmPowerUpLoading"
        Me.Text = "frmPowerUpLoading"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents timerProgress As System.Windows.Forms.Timer
    Friend WithEvents BsProgressBar As ADP400.BSProgressBar
    Friend WithEvents timerSpinner As System.Windows.Forms.Timer
    Friend WithEvents labSoftwareData As System.Windows.Forms.Label
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents labCopyright As System.Windows.Forms.Label
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox

End Class
