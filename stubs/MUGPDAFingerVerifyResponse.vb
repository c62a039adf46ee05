' Stand-in for the suite's MUGPDAFingerVerifyResponse library: the outcome in a message box titled by
' the kind of verification.
Namespace MUGPDAFingerVerifyResponse

    Public Class clsMUGPDAFingerVerifyResponse
        Public Enum FingerVerifyType
            ftFPSearch
            ftVeriPad
        End Enum

        Public Sub Display(ByVal Type As FingerVerifyType, ByVal Verified As Boolean, ByVal oBitmap As Bitmap)
            MsgBox(If(Verified, "Verified", "Not verified"), MsgBoxStyle.OkOnly, Type.ToString())
        End Sub
    End Class

End Namespace
