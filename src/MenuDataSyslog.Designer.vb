<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuDataSyslog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuDataSyslog))
        Me.labStatus = New System.Windows.Forms.Label
        Me.labTitle = New System.Windows.Forms.Label
        Me.listviewItems = New System.Windows.Forms.ListView
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.picExporting = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'labStatus
        '
        Me.labStatus.ForeColor = System.Drawing.Color.Black
        Me.labStatus.Location = New System.Drawing.Point(3, 213)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(463, 18)
        Me.labStatus.Text = "Selected Result:  1 of 15yg"
        Me.labStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "System Log Viewer"
        '
        'listviewItems
        '
        Me.listviewItems.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.listviewItems.FullRowSelect = True
        Me.listviewItems.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.listviewItems.Location = New System.Drawing.Point(0, 40)
        Me.listviewItems.Name = "listviewItems"
        Me.listviewItems.Size = New System.Drawing.Size(480, 172)
        Me.listviewItems.TabIndex = 0
        Me.listviewItems.View = System.Windows.Forms.View.Details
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
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(356, 118)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(73, 73)
        Me.PictureBoxWait.Visible = False
        '
        'picExporting
        '
        Me.picExporting.BackColor = System.Drawing.Color.Gray
        Me.picExporting.Location = New System.Drawing.Point(31, 92)
        Me.picExporting.Name = "picExporting"
        Me.picExporting.Size = New System.Drawing.Size(400, 88)
        '
        'MenuDataSyslog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBoxWait)
        Me.Controls.Add(Me.picExporting)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.listviewItems)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuDataSyslog"
        Me.Text = "MenuToolsSyslog"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents listviewItems As System.Windows.Forms.ListView
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
    Friend WithEvents picExporting As System.Windows.Forms.PictureBox
End Class
