Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class MenuSetupUsersCFRReview
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents labTitle As System.Windows.Forms.Label
	Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
	Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
	Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
	Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
	Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents labUsernameCaption As System.Windows.Forms.Label
    Friend WithEvents labActNameCaption As System.Windows.Forms.Label
    Friend WithEvents labActName As System.Windows.Forms.Label
    Friend WithEvents labUsername As System.Windows.Forms.Label
    Friend WithEvents labText As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.labTitle = New System.Windows.Forms.Label()
        Me.picboxSoftD = New System.Windows.Forms.PictureBox()
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox()
        Me.picboxSoftA = New System.Windows.Forms.PictureBox()
        Me.timerUpdateHeader = New System.Windows.Forms.Timer()
        Me.picboxSoftC = New System.Windows.Forms.PictureBox()
        Me.picboxSoftB = New System.Windows.Forms.PictureBox()
        Me.labUsernameCaption = New System.Windows.Forms.Label()
        Me.labActNameCaption = New System.Windows.Forms.Label()
        Me.labActName = New System.Windows.Forms.Label()
        Me.labUsername = New System.Windows.Forms.Label()
        Me.labText = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Users CFR Review"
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
        'labUsernameCaption
        '
        Me.labUsernameCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labUsernameCaption.ForeColor = System.Drawing.Color.Black
        Me.labUsernameCaption.Location = New System.Drawing.Point(23, 59)
        Me.labUsernameCaption.Name = "labUsernameCaption"
        Me.labUsernameCaption.Size = New System.Drawing.Size(184, 27)
        Me.labUsernameCaption.Text = "Username:"
        '
        'labActNameCaption
        '
        Me.labActNameCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labActNameCaption.ForeColor = System.Drawing.Color.Black
        Me.labActNameCaption.Location = New System.Drawing.Point(23, 94)
        Me.labActNameCaption.Name = "labActNameCaption"
        Me.labActNameCaption.Size = New System.Drawing.Size(184, 27)
        Me.labActNameCaption.Text = "Actual Name:"
        '
        'labActName
        '
        Me.labActName.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labActName.ForeColor = System.Drawing.Color.Black
        Me.labActName.Location = New System.Drawing.Point(213, 94)
        Me.labActName.Name = "labActName"
        Me.labActName.Size = New System.Drawing.Size(264, 27)
        Me.labActName.Text = "labActName"
        '
        'labUsername
        '
        Me.labUsername.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labUsername.ForeColor = System.Drawing.Color.Black
        Me.labUsername.Location = New System.Drawing.Point(213, 59)
        Me.labUsername.Name = "labUsername"
        Me.labUsername.Size = New System.Drawing.Size(264, 27)
        Me.labUsername.Text = "labUsername"
        '
        'labText
        '
        Me.labText.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labText.ForeColor = System.Drawing.Color.Black
        Me.labText.Location = New System.Drawing.Point(23, 144)
        Me.labText.Name = "labText"
        Me.labText.Size = New System.Drawing.Size(431, 78)
        Me.labText.Text = "labText"
        '
        'MenuSetupUsersCFRReview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.labText)
        Me.Controls.Add(Me.labActName)
        Me.Controls.Add(Me.labUsername)
        Me.Controls.Add(Me.labActNameCaption)
        Me.Controls.Add(Me.labUsernameCaption)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuSetupUsersCFRReview"
        Me.Text = "MenuSetupUserCFRReview"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
