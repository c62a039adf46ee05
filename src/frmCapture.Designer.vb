Partial Public Class frmCapture
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'This call is required by the Windows Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MainMenu()
        Me.mnuImages = New System.Windows.Forms.MenuItem()
        Me.mnuImagesAdd = New System.Windows.Forms.MenuItem()
        Me.mnuImagesView = New System.Windows.Forms.MenuItem()
        Me.mnuImagesCompare = New System.Windows.Forms.MenuItem()
        Me.mnuFinger = New System.Windows.Forms.MenuItem()
        Me.mnuFingerEnroll = New System.Windows.Forms.MenuItem()
        Me.mnuFingerVerify = New System.Windows.Forms.MenuItem()
        Me.Timer1 = New System.Windows.Forms.Timer()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tabLayout = New System.Windows.Forms.TabControl()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel()
        Me.btnLocal = New System.Windows.Forms.Button()
        Me.btnPrev = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.lblNumHits = New System.Windows.Forms.Label()
        Me.mnuRefreshData = New System.Windows.Forms.MenuItem()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuImages)
        Me.mnuMain.MenuItems.Add(Me.mnuFinger)
        Me.mnuMain.MenuItems.Add(Me.mnuRefreshData)
        '
        'mnuImages
        '
        Me.mnuImages.MenuItems.Add(Me.mnuImagesAdd)
        Me.mnuImages.MenuItems.Add(Me.mnuImagesView)
        Me.mnuImages.MenuItems.Add(Me.mnuImagesCompare)
        Me.mnuImages.Text = "Images"
        '
        'mnuImagesAdd
        '
        Me.mnuImagesAdd.Text = "Add"
        '
        'mnuImagesView
        '
        Me.mnuImagesView.Text = "View"
        '
        'mnuImagesCompare
        '
        Me.mnuImagesCompare.Enabled = False
        Me.mnuImagesCompare.Text = "Compare"
        '
        'mnuFinger
        '
        Me.mnuFinger.MenuItems.Add(Me.mnuFingerEnroll)
        Me.mnuFinger.MenuItems.Add(Me.mnuFingerVerify)
        Me.mnuFinger.Text = "Finger"
        '
        'mnuFingerEnroll
        '
        Me.mnuFingerEnroll.Text = "Enroll"
        '
        'mnuFingerVerify
        '
        Me.mnuFingerVerify.Text = "Verify"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(176, 240)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'tabLayout
        '
        Me.tabLayout.Location = New System.Drawing.Point(0, 0)
        Me.tabLayout.Name = "tabLayout"
        Me.tabLayout.SelectedIndex = 0
        Me.tabLayout.Size = New System.Drawing.Size(234, 232)
        Me.tabLayout.TabIndex = 1
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(112, 240)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(56, 24)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "Save"
        '
        'btnLocal
        '
        Me.btnLocal.Location = New System.Drawing.Point(8, 240)
        Me.btnLocal.Name = "btnLocal"
        Me.btnLocal.Size = New System.Drawing.Size(72, 24)
        Me.btnLocal.TabIndex = 0
        Me.btnLocal.Text = "Save Local"
        '
        'btnPrev
        '
        Me.btnPrev.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.btnPrev.Location = New System.Drawing.Point(8, 242)
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.Size = New System.Drawing.Size(20, 20)
        Me.btnPrev.TabIndex = 4
        Me.btnPrev.Text = "<"
        Me.btnPrev.Visible = False
        '
        'btnNext
        '
        Me.btnNext.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.btnNext.Location = New System.Drawing.Point(148, 242)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(20, 20)
        Me.btnNext.TabIndex = 5
        Me.btnNext.Text = ">"
        Me.btnNext.Visible = False
        '
        'lblNumHits
        '
        Me.lblNumHits.Location = New System.Drawing.Point(34, 244)
        Me.lblNumHits.Name = "lblNumHits"
        Me.lblNumHits.Size = New System.Drawing.Size(108, 18)
        Me.lblNumHits.Text = "Hit # of ##"
        Me.lblNumHits.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblNumHits.Visible = False
        '
        'mnuRefreshData
        '
        Me.mnuRefreshData.Enabled = False
        Me.mnuRefreshData.Text = "Refresh Data"
        '
        'frmCapture
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(234, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblNumHits)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnPrev)
        Me.Controls.Add(Me.btnLocal)
        Me.Controls.Add(Me.tabLayout)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Menu = Me.mnuMain
        Me.Name = "frmCapture"
        Me.Text = "Capture"
        Me.ResumeLayout(False)

    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tabLayout As System.Windows.Forms.TabControl
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents mnuFinger As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFingerEnroll As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFingerVerify As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImages As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesAdd As System.Windows.Forms.MenuItem
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents btnLocal As System.Windows.Forms.Button
    Friend WithEvents mnuImagesCompare As System.Windows.Forms.MenuItem
    Friend WithEvents btnPrev As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents lblNumHits As System.Windows.Forms.Label
    Friend WithEvents mnuRefreshData As System.Windows.Forms.MenuItem

#End Region

End Class
