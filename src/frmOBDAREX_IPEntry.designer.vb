<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOBDAREX_IPEntry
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
        Me.txtAddress0 = New System.Windows.Forms.TextBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.labNoteCaption = New System.Windows.Forms.Label
        Me.labNote = New System.Windows.Forms.Label
        Me.labCaption = New System.Windows.Forms.Label
        Me.labTitle = New System.Windows.Forms.Label
        Me.timerKeydown = New System.Windows.Forms.Timer
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.txtAddress1 = New System.Windows.Forms.TextBox
        Me.txtAddress2 = New System.Windows.Forms.TextBox
        Me.txtAddress3 = New System.Windows.Forms.TextBox
        Me.labDot0 = New System.Windows.Forms.Label
        Me.labDot1 = New System.Windows.Forms.Label
        Me.labDot2 = New System.Windows.Forms.Label
        Me.paneltxtAddress1 = New System.Windows.Forms.Panel
        Me.paneltxtAddress0 = New System.Windows.Forms.Panel
        Me.paneltxtAddress2 = New System.Windows.Forms.Panel
        Me.paneltxtAddress3 = New System.Windows.Forms.Panel
        Me.paneltxtAddress1.SuspendLayout()
        Me.paneltxtAddress0.SuspendLayout()
        Me.paneltxtAddress2.SuspendLayout()
        Me.paneltxtAddress3.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtAddress0
        '
        Me.txtAddress0.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtAddress0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddress0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtAddress0.ForeColor = System.Drawing.Color.White
        Me.txtAddress0.Location = New System.Drawing.Point(3, 1)
        Me.txtAddress0.Name = "txtAddress0"
        Me.txtAddress0.Size = New System.Drawing.Size(44, 29)
        Me.txtAddress0.TabIndex = 20
        Me.txtAddress0.Text = "255"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Location = New System.Drawing.Point(63, 190)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(397, 1)
        '
        'labNoteCaption
        '
        Me.labNoteCaption.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labNoteCaption.ForeColor = System.Drawing.Color.Black
        Me.labNoteCaption.Location = New System.Drawing.Point(9, 179)
        Me.labNoteCaption.Name = "labNoteCaption"
        Me.labNoteCaption.Size = New System.Drawing.Size(51, 19)
        Me.labNoteCaption.Text = "Note"
        '
        'labNote
        '
        Me.labNote.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labNote.ForeColor = System.Drawing.Color.Black
        Me.labNote.Location = New System.Drawing.Point(21, 201)
        Me.labNote.Name = "labNote"
        Me.labNote.Size = New System.Drawing.Size(396, 22)
        Me.labNote.Text = "Label2"
        '
        'labCaption
        '
        Me.labCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCaption.ForeColor = System.Drawing.Color.Black
        Me.labCaption.Location = New System.Drawing.Point(0, 115)
        Me.labCaption.Name = "labCaption"
        Me.labCaption.Size = New System.Drawing.Size(135, 65)
        Me.labCaption.Text = "Label1"
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(2, 2)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "IP Entry"
        Me.labTitle.Visible = False
        '
        'timerKeydown
        '
        Me.timerKeydown.Interval = 2000
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(359, 246)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(235, 246)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(116, 246)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(293, 2)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
        '
        'picboxSoftA
        '
        Me.picboxSoftA.Location = New System.Drawing.Point(2, 246)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'txtAddress1
        '
        Me.txtAddress1.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtAddress1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddress1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtAddress1.ForeColor = System.Drawing.Color.White
        Me.txtAddress1.Location = New System.Drawing.Point(3, 1)
        Me.txtAddress1.Name = "txtAddress1"
        Me.txtAddress1.Size = New System.Drawing.Size(44, 29)
        Me.txtAddress1.TabIndex = 21
        Me.txtAddress1.Text = "255"
        '
        'txtAddress2
        '
        Me.txtAddress2.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtAddress2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddress2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtAddress2.ForeColor = System.Drawing.Color.White
        Me.txtAddress2.Location = New System.Drawing.Point(3, 1)
        Me.txtAddress2.Name = "txtAddress2"
        Me.txtAddress2.Size = New System.Drawing.Size(44, 29)
        Me.txtAddress2.TabIndex = 22
        Me.txtAddress2.Text = "255"
        '
        'txtAddress3
        '
        Me.txtAddress3.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtAddress3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddress3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtAddress3.ForeColor = System.Drawing.Color.White
        Me.txtAddress3.Location = New System.Drawing.Point(3, 1)
        Me.txtAddress3.Name = "txtAddress3"
        Me.txtAddress3.Size = New System.Drawing.Size(44, 29)
        Me.txtAddress3.TabIndex = 23
        Me.txtAddress3.Text = "255"
        '
        'labDot0
        '
        Me.labDot0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDot0.ForeColor = System.Drawing.Color.Black
        Me.labDot0.Location = New System.Drawing.Point(218, 118)
        Me.labDot0.Name = "labDot0"
        Me.labDot0.Size = New System.Drawing.Size(16, 29)
        Me.labDot0.Text = "."
        '
        'labDot1
        '
        Me.labDot1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDot1.ForeColor = System.Drawing.Color.Black
        Me.labDot1.Location = New System.Drawing.Point(294, 115)
        Me.labDot1.Name = "labDot1"
        Me.labDot1.Size = New System.Drawing.Size(16, 29)
        Me.labDot1.Text = "."
        '
        'labDot2
        '
        Me.labDot2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDot2.ForeColor = System.Drawing.Color.Black
        Me.labDot2.Location = New System.Drawing.Point(369, 118)
        Me.labDot2.Name = "labDot2"
        Me.labDot2.Size = New System.Drawing.Size(16, 29)
        Me.labDot2.Text = "."
        '
        'paneltxtAddress1
        '
        Me.paneltxtAddress1.BackColor = System.Drawing.Color.White
        Me.paneltxtAddress1.Controls.Add(Me.txtAddress1)
        Me.paneltxtAddress1.Location = New System.Drawing.Point(237, 115)
        Me.paneltxtAddress1.Name = "paneltxtAddress1"
        Me.paneltxtAddress1.Size = New System.Drawing.Size(50, 29)
        '
        'paneltxtAddress0
        '
        Me.paneltxtAddress0.BackColor = System.Drawing.Color.White
        Me.paneltxtAddress0.Controls.Add(Me.txtAddress0)
        Me.paneltxtAddress0.Location = New System.Drawing.Point(161, 115)
        Me.paneltxtAddress0.Name = "paneltxtAddress0"
        Me.paneltxtAddress0.Size = New System.Drawing.Size(50, 29)
        '
        'paneltxtAddress2
        '
        Me.paneltxtAddress2.BackColor = System.Drawing.Color.White
        Me.paneltxtAddress2.Controls.Add(Me.txtAddress2)
        Me.paneltxtAddress2.Location = New System.Drawing.Point(313, 115)
        Me.paneltxtAddress2.Name = "paneltxtAddress2"
        Me.paneltxtAddress2.Size = New System.Drawing.Size(50, 29)
        '
        'paneltxtAddress3
        '
        Me.paneltxtAddress3.BackColor = System.Drawing.Color.White
        Me.paneltxtAddress3.Controls.Add(Me.txtAddress3)
        Me.paneltxtAddress3.Location = New System.Drawing.Point(389, 115)
        Me.paneltxtAddress3.Name = "paneltxtAddress3"
        Me.paneltxtAddress3.Size = New System.Drawing.Size(50, 29)
        '
        'frmOBDAREX_IPEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.paneltxtAddress3)
        Me.Controls.Add(Me.paneltxtAddress2)
        Me.Controls.Add(Me.paneltxtAddress0)
        Me.Controls.Add(Me.labDot2)
        Me.Controls.Add(Me.labDot1)
        Me.Controls.Add(Me.labDot0)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.labNoteCaption)
        Me.Controls.Add(Me.labNote)
        Me.Controls.Add(Me.labCaption)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.paneltxtAddress1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmOBDAREX_IPEntry"
        Me.Text = "frmOBDAREX_IPEntry"
        Me.paneltxtAddress1.ResumeLayout(False)
        Me.paneltxtAddress0.ResumeLayout(False)
        Me.paneltxtAddress2.ResumeLayout(False)
        Me.paneltxtAddress3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtAddress0 As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents labNoteCaption As System.Windows.Forms.Label
    Friend WithEvents labNote As System.Windows.Forms.Label
    Friend WithEvents labCaption As System.Windows.Forms.Label
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents timerKeydown As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents txtAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents txtAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents txtAddress3 As System.Windows.Forms.TextBox
    Friend WithEvents labDot0 As System.Windows.Forms.Label
    Friend WithEvents labDot1 As System.Windows.Forms.Label
    Friend WithEvents labDot2 As System.Windows.Forms.Label
    Friend WithEvents paneltxtAddress1 As System.Windows.Forms.Panel
    Friend WithEvents paneltxtAddress0 As System.Windows.Forms.Panel
    Friend WithEvents paneltxtAddress2 As System.Windows.Forms.Panel
    Friend WithEvents paneltxtAddress3 As System.Windows.Forms.Panel
End Class
