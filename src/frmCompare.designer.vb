<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCompare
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
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuOK = New System.Windows.Forms.MenuItem
        Me.btnOK = New System.Windows.Forms.Button
        Me.pbCompare = New System.Windows.Forms.PictureBox
        Me.pbImage = New System.Windows.Forms.PictureBox
        Me.lblCompare = New System.Windows.Forms.Label
        Me.lblImage = New System.Windows.Forms.Label
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuOK)
        '
        'mnuOK
        '
        Me.mnuOK.Text = "OK"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(3, 232)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(234, 33)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'pbCompare
        '
        Me.pbCompare.Location = New System.Drawing.Point(3, 3)
        Me.pbCompare.Name = "pbCompare"
        Me.pbCompare.Size = New System.Drawing.Size(108, 183)
        Me.pbCompare.Visible = False
        '
        'pbImage
        '
        Me.pbImage.Location = New System.Drawing.Point(129, 3)
        Me.pbImage.Name = "pbImage"
        Me.pbImage.Size = New System.Drawing.Size(108, 183)
        Me.pbImage.Visible = False
        '
        'lblCompare
        '
        Me.lblCompare.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblCompare.Location = New System.Drawing.Point(3, 213)
        Me.lblCompare.Name = "lblCompare"
        Me.lblCompare.Size = New System.Drawing.Size(108, 16)
        Me.lblCompare.Text = "Compare Image"
        Me.lblCompare.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblImage
        '
        Me.lblImage.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblImage.Location = New System.Drawing.Point(129, 213)
        Me.lblImage.Name = "lblImage"
        Me.lblImage.Size = New System.Drawing.Size(108, 16)
        Me.lblImage.Text = "Record Image"
        Me.lblImage.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmCompare
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblImage)
        Me.Controls.Add(Me.lblCompare)
        Me.Controls.Add(Me.pbImage)
        Me.Controls.Add(Me.pbCompare)
        Me.Controls.Add(Me.btnOK)
        Me.Menu = Me.mnuMain
        Me.Name = "frmCompare"
        Me.Text = "Compare"
        Me.ResumeLayout(False)

    End Sub
    Private mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuOK As System.Windows.Forms.MenuItem
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents pbCompare As System.Windows.Forms.PictureBox
    Friend WithEvents pbImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblCompare As System.Windows.Forms.Label
    Friend WithEvents lblImage As System.Windows.Forms.Label
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel

End Class
