<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUnlockScreen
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUnlockScreen))
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.labSerialNo = New System.Windows.Forms.Label
        Me.txtUnlock09 = New System.Windows.Forms.TextBox
        Me.txtUnlock08 = New System.Windows.Forms.TextBox
        Me.txtUnlock07 = New System.Windows.Forms.TextBox
        Me.txtUnlock06 = New System.Windows.Forms.TextBox
        Me.txtUnlock05 = New System.Windows.Forms.TextBox
        Me.txtUnlock04 = New System.Windows.Forms.TextBox
        Me.txtUnlock03 = New System.Windows.Forms.TextBox
        Me.txtUnlock02 = New System.Windows.Forms.TextBox
        Me.txtUnlock01 = New System.Windows.Forms.TextBox
        Me.txtUnlock00 = New System.Windows.Forms.TextBox
        Me.txtUnlock13 = New System.Windows.Forms.TextBox
        Me.txtUnlock12 = New System.Windows.Forms.TextBox
        Me.txtUnlock11 = New System.Windows.Forms.TextBox
        Me.txtUnlock10 = New System.Windows.Forms.TextBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.labTitle = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 236)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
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
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(49, 63)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(56, 57)
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(120, 58)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(332, 74)
        Me.Label1.Text = "This instrument is locked.  Please contact the supplier to obtain the key code."
        '
        'labSerialNo
        '
        Me.labSerialNo.ForeColor = System.Drawing.Color.Black
        Me.labSerialNo.Location = New System.Drawing.Point(333, 204)
        Me.labSerialNo.Name = "labSerialNo"
        Me.labSerialNo.Size = New System.Drawing.Size(132, 20)
        Me.labSerialNo.Text = "Serial No: BU123456"
        Me.labSerialNo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtUnlock09
        '
        Me.txtUnlock09.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock09.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock09.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock09.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock09.Location = New System.Drawing.Point(303, 163)
        Me.txtUnlock09.Name = "txtUnlock09"
        Me.txtUnlock09.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock09.TabIndex = 26
        Me.txtUnlock09.Text = "_"
        '
        'txtUnlock08
        '
        Me.txtUnlock08.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock08.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock08.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock08.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock08.Location = New System.Drawing.Point(280, 163)
        Me.txtUnlock08.Name = "txtUnlock08"
        Me.txtUnlock08.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock08.TabIndex = 25
        Me.txtUnlock08.Text = "_"
        '
        'txtUnlock07
        '
        Me.txtUnlock07.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock07.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock07.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock07.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock07.Location = New System.Drawing.Point(241, 163)
        Me.txtUnlock07.Name = "txtUnlock07"
        Me.txtUnlock07.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock07.TabIndex = 24
        Me.txtUnlock07.Text = "_"
        '
        'txtUnlock06
        '
        Me.txtUnlock06.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock06.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock06.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock06.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock06.Location = New System.Drawing.Point(218, 163)
        Me.txtUnlock06.Name = "txtUnlock06"
        Me.txtUnlock06.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock06.TabIndex = 23
        Me.txtUnlock06.Text = "_"
        '
        'txtUnlock05
        '
        Me.txtUnlock05.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock05.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock05.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock05.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock05.Location = New System.Drawing.Point(179, 163)
        Me.txtUnlock05.Name = "txtUnlock05"
        Me.txtUnlock05.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock05.TabIndex = 22
        Me.txtUnlock05.Text = "_"
        '
        'txtUnlock04
        '
        Me.txtUnlock04.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock04.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock04.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock04.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock04.Location = New System.Drawing.Point(156, 163)
        Me.txtUnlock04.Name = "txtUnlock04"
        Me.txtUnlock04.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock04.TabIndex = 21
        Me.txtUnlock04.Text = "_"
        '
        'txtUnlock03
        '
        Me.txtUnlock03.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock03.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock03.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock03.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock03.Location = New System.Drawing.Point(117, 163)
        Me.txtUnlock03.Name = "txtUnlock03"
        Me.txtUnlock03.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock03.TabIndex = 20
        Me.txtUnlock03.Text = "_"
        '
        'txtUnlock02
        '
        Me.txtUnlock02.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock02.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock02.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock02.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock02.Location = New System.Drawing.Point(92, 163)
        Me.txtUnlock02.Name = "txtUnlock02"
        Me.txtUnlock02.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock02.TabIndex = 19
        Me.txtUnlock02.Text = "_"
        '
        'txtUnlock01
        '
        Me.txtUnlock01.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock01.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock01.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock01.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock01.Location = New System.Drawing.Point(55, 163)
        Me.txtUnlock01.Name = "txtUnlock01"
        Me.txtUnlock01.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock01.TabIndex = 18
        Me.txtUnlock01.Text = "_"
        '
        'txtUnlock00
        '
        Me.txtUnlock00.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock00.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock00.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock00.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock00.Location = New System.Drawing.Point(30, 163)
        Me.txtUnlock00.Name = "txtUnlock00"
        Me.txtUnlock00.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock00.TabIndex = 17
        Me.txtUnlock00.Text = "_"
        '
        'txtUnlock13
        '
        Me.txtUnlock13.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock13.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock13.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock13.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock13.Location = New System.Drawing.Point(427, 163)
        Me.txtUnlock13.Name = "txtUnlock13"
        Me.txtUnlock13.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock13.TabIndex = 30
        Me.txtUnlock13.Text = "_"
        '
        'txtUnlock12
        '
        Me.txtUnlock12.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock12.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock12.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock12.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock12.Location = New System.Drawing.Point(404, 163)
        Me.txtUnlock12.Name = "txtUnlock12"
        Me.txtUnlock12.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock12.TabIndex = 29
        Me.txtUnlock12.Text = "_"
        '
        'txtUnlock11
        '
        Me.txtUnlock11.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock11.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock11.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock11.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock11.Location = New System.Drawing.Point(365, 163)
        Me.txtUnlock11.Name = "txtUnlock11"
        Me.txtUnlock11.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock11.TabIndex = 28
        Me.txtUnlock11.Text = "_"
        '
        'txtUnlock10
        '
        Me.txtUnlock10.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtUnlock10.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUnlock10.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtUnlock10.ForeColor = System.Drawing.Color.Black
        Me.txtUnlock10.Location = New System.Drawing.Point(342, 163)
        Me.txtUnlock10.Name = "txtUnlock10"
        Me.txtUnlock10.Size = New System.Drawing.Size(18, 29)
        Me.txtUnlock10.TabIndex = 27
        Me.txtUnlock10.Text = "_"
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(291, 3)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.Black
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Please enter key code"
        '
        'frmUnlockScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.txtUnlock13)
        Me.Controls.Add(Me.txtUnlock12)
        Me.Controls.Add(Me.txtUnlock11)
        Me.Controls.Add(Me.txtUnlock10)
        Me.Controls.Add(Me.txtUnlock09)
        Me.Controls.Add(Me.txtUnlock08)
        Me.Controls.Add(Me.txtUnlock07)
        Me.Controls.Add(Me.txtUnlock06)
        Me.Controls.Add(Me.txtUnlock05)
        Me.Controls.Add(Me.txtUnlock04)
        Me.Controls.Add(Me.txtUnlock03)
        Me.Controls.Add(Me.txtUnlock02)
        Me.Controls.Add(Me.txtUnlock01)
        Me.Controls.Add(Me.txtUnlock00)
        Me.Controls.Add(Me.labSerialNo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmUnlockScreen"
        Me.Text = "frmUnlockScreen"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents labSerialNo As System.Windows.Forms.Label
    Friend WithEvents txtUnlock09 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock08 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock07 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock06 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock05 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock04 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock03 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock02 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock01 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock00 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock13 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock12 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock11 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnlock10 As System.Windows.Forms.TextBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents labTitle As System.Windows.Forms.Label
End Class
