<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMethodSelectByNo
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
        Me.labTitle = New System.Windows.Forms.Label
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.labMethodNumberCaption = New System.Windows.Forms.Label
        Me.labMethodNameCaption = New System.Windows.Forms.Label
        Me.labMethodName = New System.Windows.Forms.Label
        Me.txtMethodNumber = New System.Windows.Forms.TextBox
        Me.timerKeydown = New System.Windows.Forms.Timer
        Me.paneltxtMethodNumber = New System.Windows.Forms.Panel
        Me.paneltxtMethodNumber.SuspendLayout()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Method Select By Number"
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
        'labMethodNumberCaption
        '
        Me.labMethodNumberCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labMethodNumberCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labMethodNumberCaption.ForeColor = System.Drawing.Color.Black
        Me.labMethodNumberCaption.Location = New System.Drawing.Point(0, 99)
        Me.labMethodNumberCaption.Name = "labMethodNumberCaption"
        Me.labMethodNumberCaption.Size = New System.Drawing.Size(209, 27)
        Me.labMethodNumberCaption.Text = "Method Number:"
        Me.labMethodNumberCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labMethodNameCaption
        '
        Me.labMethodNameCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labMethodNameCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labMethodNameCaption.ForeColor = System.Drawing.Color.Black
        Me.labMethodNameCaption.Location = New System.Drawing.Point(0, 137)
        Me.labMethodNameCaption.Name = "labMethodNameCaption"
        Me.labMethodNameCaption.Size = New System.Drawing.Size(209, 27)
        Me.labMethodNameCaption.Text = "Method Name:"
        Me.labMethodNameCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labMethodName
        '
        Me.labMethodName.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labMethodName.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labMethodName.ForeColor = System.Drawing.Color.Black
        Me.labMethodName.Location = New System.Drawing.Point(230, 137)
        Me.labMethodName.Name = "labMethodName"
        Me.labMethodName.Size = New System.Drawing.Size(247, 26)
        Me.labMethodName.Text = "Label3"
        '
        'txtMethodNumber
        '
        Me.txtMethodNumber.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtMethodNumber.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMethodNumber.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtMethodNumber.ForeColor = System.Drawing.Color.White
        Me.txtMethodNumber.Location = New System.Drawing.Point(2, 0)
        Me.txtMethodNumber.Name = "txtMethodNumber"
        Me.txtMethodNumber.Size = New System.Drawing.Size(138, 29)
        Me.txtMethodNumber.TabIndex = 9
        '
        'timerKeydown
        '
        Me.timerKeydown.Interval = 2000
        '
        'paneltxtMethodNumber
        '
        Me.paneltxtMethodNumber.BackColor = System.Drawing.Color.White
        Me.paneltxtMethodNumber.Controls.Add(Me.txtMethodNumber)
        Me.paneltxtMethodNumber.Location = New System.Drawing.Point(230, 99)
        Me.paneltxtMethodNumber.Name = "paneltxtMethodNumber"
        Me.paneltxtMethodNumber.Size = New System.Drawing.Size(142, 27)
        '
        'frmMethodSelectByNo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.paneltxtMethodNumber)
        Me.Controls.Add(Me.labMethodName)
        Me.Controls.Add(Me.labMethodNameCaption)
        Me.Controls.Add(Me.labMethodNumberCaption)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMethodSelectByNo"
        Me.Text = "Form1"
        Me.paneltxtMethodNumber.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents labMethodNumberCaption As System.Windows.Forms.Label
    Friend WithEvents labMethodNameCaption As System.Windows.Forms.Label
    Friend WithEvents labMethodName As System.Windows.Forms.Label
    Friend WithEvents txtMethodNumber As System.Windows.Forms.TextBox
    Friend WithEvents timerKeydown As System.Windows.Forms.Timer
    Friend WithEvents paneltxtMethodNumber As System.Windows.Forms.Panel
End Class
