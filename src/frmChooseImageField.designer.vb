Partial Public Class frmChooseImageField
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblPrompt As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lstImageField As System.Windows.Forms.ListBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPrompt = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lstImageField = New System.Windows.Forms.ListBox
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        '
        'lblPrompt
        '
        Me.lblPrompt.Location = New System.Drawing.Point(8, 8)
        Me.lblPrompt.Size = New System.Drawing.Size(144, 16)
        Me.lblPrompt.Text = "Choose an Image Field:"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(176, 96)
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(112, 96)
        Me.btnOK.Size = New System.Drawing.Size(56, 24)
        Me.btnOK.Text = "OK"
        '
        'lstImageField
        '
        Me.lstImageField.Location = New System.Drawing.Point(8, 32)
        Me.lstImageField.Size = New System.Drawing.Size(224, 58)
        '
        'frmChooseImageField
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(234, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.lstImageField)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblPrompt)
        Me.Menu = Me.mnuMain
        Me.Text = "Choose Field"

    End Sub

End Class
