' 1.0.1308 - Modified public function "Display()" to accept a new
'      parameter for the selected image field.
Public Class frmChooseImageField
    Private m_cImageFields As Collection
    Private m_oSelectedField As MUGPDAClass.clsField
    Private m_bOK As Boolean
    Private m_bInputPanelEnabled As Boolean
    Private m_sLastError As String

    ''' <summary>
    ''' Blocks until the dialog closes. It returns True only after OK with a selection; on Cancel,
    ''' oSelectedField comes back as Nothing.
    ''' </summary>
    Public Function Display(ByVal cImageFields As Collection, ByRef oSelectedField As MUGPDAClass.clsField) As Boolean
        ' Description: This function accepts a collection of 
        '   MUGPDAClass.clsFields and displays them in a list,
        '   returning the one the user selects.
        ' Accepts:
        '       cImageFields - Required
        '       oSelectedField - Field selected by the user.
        ' Returns: 
        '       True if user selects one of the fields.
        '       False if cancelled.

        m_cImageFields = cImageFields

        Me.ShowDialog()

        oSelectedField = m_oSelectedField
        Display = m_bOK
    End Function

 
    Private Sub frmChooseImageField_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_bInputPanelEnabled = Me.InputPanel1.Enabled
        ' The timer defers DisplayInit until Load has returned, so the list is filled and any
        ' error is shown from the message loop.
        Me.Timer1.Interval = 10
        Me.Timer1.Enabled = True
    End Sub
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim iResult As Integer

        ' Stopping the timer first makes the tick run only once.
        Me.Timer1.Enabled = False

        iResult = DisplayInit
        ' A nonzero result means failure. Cancel is re-enabled so the user can still leave, while
        ' OK stays disabled.
        If iResult Then
            MsgBox(m_sLastError, , Me.Text)
            Me.btnCancel.Enabled = True
        End If

    End Sub
    Private Function DisplayInit() As Integer
        On Error GoTo ErrorHandler

        ' Starts as failure, so any early exit or trapped error returns 1.
        DisplayInit = 1

        ' The input panel stays off while the dialog is open. The Closing handler restores the
        ' state saved in Load.
        Me.InputPanel1.Enabled = False

        Call PlaceControls()
        ' Both buttons stay disabled until the list is filled, so no click acts on a partial list.
        Me.btnOK.Enabled = False
        Me.btnCancel.Enabled = False

        If FillImageFieldList() Then Exit Function
        
        Me.btnOK.Enabled = True
        Me.btnCancel.Enabled = True

        DisplayInit = 0
        Exit Function
        
ErrorHandler:
        m_sLastError = "frmChooseImageField.DisplayInit: " & Err.Number & " - " & Err.Description
        
    End Function

    Private Sub PlaceControls()
        Dim lFormTop As Long
        Dim lFormLeft As Long
        Dim lFormWidth As Long
        Dim lFormHeight As Long

        Dim oFormDisplay As New MUGPDADisplayForm.clsMUGPDADisplayForm

        Call oFormDisplay.GetWorkingDimensions(Me, lFormTop, lFormLeft, lFormHeight, lFormWidth, Me.InputPanel1)

        Me.lblPrompt.Top = lFormTop + 8

        ' Each control sits 8 pixels below the one above it, starting from the top of the working
        ' area. OK shares Cancel's row.
        Me.lstImageField.Top = Me.lblPrompt.Top + Me.lblPrompt.Height + 8

        Me.btnCancel.Top = Me.lstImageField.Top + Me.lstImageField.Height + 8

        Me.btnOK.Top = Me.btnCancel.Top

        Application.DoEvents()

    End Sub

    Private Function FillImageFieldList() As Integer
        ' Description: This procedure populates the list of fields.

        Dim lIndex As Long

        Dim oField As MUGPDAClass.clsField

        On Error GoTo ErrorHandler

        ' Initialize
        FillImageFieldList = 1

        Me.lstImageField.Items.Clear()
        ' Collection indexes start at 1. The items are clsField objects, so SelectedItem can be
        ' read back as a field on OK.
        For lIndex = 1 To m_cImageFields.Count
            oField = m_cImageFields.Item(lIndex)
            Me.lstImageField.Items.Add(oField)
        Next
        ' With an empty collection nothing is selected, and OK then does nothing.
        If m_cImageFields.Count > 0 Then
            Me.lstImageField.SelectedIndex = 0
        End If

        FillImageFieldList = 0

        Exit Function

ErrorHandler:
        m_sLastError = "frmChooseImageField.FillImageFieldList: " & Err.Number & " - " & Err.Description

    End Function

    
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Description: The user clicked OK.  Load the selected field into the
        '   return parameter.

        If Me.lstImageField.SelectedItem Is Nothing Then Exit Sub

        m_oSelectedField = Me.lstImageField.SelectedItem

        m_bOK = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Description: The user hit cancel.  Simply close the form.

        m_oSelectedField = Nothing
        m_bOK = False

        Me.Close()
    End Sub

    Private Sub frmChooseImageField_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Description: The form is closing.  Turn the input panel back on if it was enabled when we entered.

        Me.InputPanel1.Enabled = m_bInputPanelEnabled
    End Sub
End Class
