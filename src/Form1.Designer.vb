<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.btnSet = New System.Windows.Forms.Button
        Me.infoLab = New System.Windows.Forms.Label
        Me.pBar = New System.Windows.Forms.ProgressBar
        Me.waitLab = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnSet
        '
        Me.btnSet.BackColor = System.Drawing.SystemColors.Control
        Me.btnSet.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold)
        Me.btnSet.Location = New System.Drawing.Point(116, 113)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(249, 50)
        Me.btnSet.TabIndex = 3
        Me.btnSet.Text = "Start"
        '
        'infoLab
        '
        Me.infoLab.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold)
        Me.infoLab.ForeColor = System.Drawing.Color.White
        Me.infoLab.Location = New System.Drawing.Point(7, 5)
        Me.infoLab.Name = "infoLab"
        Me.infoLab.Size = New System.Drawing.Size(467, 96)
        Me.infoLab.Text = "Press ""Start"" to update the MCT4 system software for versions V1.0 to VX.X"
        Me.infoLab.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(38, 223)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(405, 29)
        Me.pBar.Visible = False
        '
        'waitLab
        '
        Me.waitLab.Font = New System.Drawing.Font("Tahoma", 16.0!, System.Drawing.FontStyle.Bold)
        Me.waitLab.ForeColor = System.Drawing.Color.Yellow
        Me.waitLab.Location = New System.Drawing.Point(86, 189)
        Me.waitLab.Name = "waitLab"
        Me.waitLab.Size = New System.Drawing.Size(309, 28)
        Me.waitLab.Text = "Please Wait....."
        Me.waitLab.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.waitLab.Visible = False
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.waitLab)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.infoLab)
        Me.Controls.Add(Me.btnSet)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents infoLab As System.Windows.Forms.Label
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents waitLab As System.Windows.Forms.Label

End Class
