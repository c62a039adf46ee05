' Stand-in for the suite's MUGPDADisplayForm library: the working area of a form is its client area.
Namespace MUGPDADisplayForm

    Public Class clsMUGPDADisplayForm
        Public Sub GetWorkingDimensions(ByVal oForm As Form, ByRef Top As Long, ByRef Left As Long, _
                                        ByRef Height As Long, ByRef Width As Long, _
                                        ByVal oInputPanel As Microsoft.WindowsCE.Forms.InputPanel)
            Top = oForm.ClientRectangle.Top
            Left = oForm.ClientRectangle.Left
            Height = oForm.ClientRectangle.Height
            Width = oForm.ClientRectangle.Width
        End Sub
    End Class

End Namespace
