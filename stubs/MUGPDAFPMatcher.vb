' Stand-in for the suite's fingerprint matcher (MUGPDAFPMatcher). Its rule: a print matches a
' template when their bytes are equal (the stand-in's template is the captured image itself).
Namespace MUGPDAFPMatcher

    Public Class clsMUGPDAFPMatcher
        Private m_oTemplate() As Byte
        Public Property LastError As String = ""

        Public Function LoadTemplateFromFile(ByVal sFile As String) As Integer
            If Not System.IO.File.Exists(sFile) Then
                LastError = "Template file does not exist (" & sFile & ")."
                Return 1
            End If
            m_oTemplate = System.IO.File.ReadAllBytes(sFile)
            Return 0
        End Function

        Public Function VerifyFingerFromFile(ByVal sFile As String, ByRef Verified As Boolean) As Integer
            If Not System.IO.File.Exists(sFile) Then
                LastError = "Fingerprint file does not exist (" & sFile & ")."
                Return 1
            End If
            Verified = Matches(m_oTemplate, System.IO.File.ReadAllBytes(sFile))
            Return 0
        End Function

        Friend Shared Function Matches(ByVal oTemplate() As Byte, ByVal oPrint() As Byte) As Boolean
            Return oTemplate IsNot Nothing AndAlso oPrint IsNot Nothing AndAlso oTemplate.SequenceEqual(oPrint)
        End Function
    End Class

End Namespace
