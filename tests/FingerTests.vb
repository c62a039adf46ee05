''' <summary>Jobs 8 and 9: enroll a finger, verify a finger on the server.</summary>
Public Class FingerTests

    <Fact>
    Public Sub Job8_EnrollsAFingerForTheRecord()
        Dim sData As String = CopySample()
        Drive(StoredRecord(sData), _
              Menu("Finger", "Enroll"), PickFile(SampleFile("print2.jpg")), TypeIn("Finger", "LeftThumb"), _
              Press("Cancel"))
        ' Single fails unless exactly one Objects row has Finger "LeftThumb", so enrolling the
        ' same finger twice would also fail here.
        Dim oPrint As DataRow = Rows(sData, "Objects").Single(Function(r) r("Finger") = "LeftThumb")
        ' R_ID and D_ID come from StoredRecord. F_ID "20" and the category "Fingerprint" are the
        ' values the enrollment is expected to write.
        Assert.Equal({SampleR_ID, "1", "20", "Fingerprint"}, {"R_ID", "D_ID", "F_ID", "ObjectCategoryCode"}.Select(Function(c) oPrint(c)))
        ' Blob is stored as Base64 text, so decoding it must give back the picked file byte for
        ' byte.
        Assert.Equal(IO.File.ReadAllBytes(SampleFile("print2.jpg")), Convert.FromBase64String(oPrint("Blob")))
    End Sub

    <Fact>
    Public Sub Job9_VerifiesTheEnrolledPrintOnTheServer()
        ' There are two rounds on the same finger. print.jpg must match the stored RightIndex
        ' print and print2.jpg must not, each result answered in an ftVeriPad message box.
        Drive(StoredRecord(CopySample()), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print.jpg")), TypeIn("Finger", "RightIndex"), _
              Answer("ftVeriPad", "Verified"), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print2.jpg")), TypeIn("Finger", "RightIndex"), _
              Answer("ftVeriPad", "Not verified"), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job9_AFingerWithNoPrintOffersRetryAndCancel()
        Const sMessage As String = "Unable to complete verification process: No template enrolled for finger LeftRing"
        ' The same message is expected twice: Retry must bring the box back, and Cancel must end
        ' the attempt and leave the capture screen open.
        Drive(StoredRecord(CopySample()), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print.jpg")), TypeIn("Finger", "LeftRing"), _
              Answer("Capture", sMessage, "Retry"), _
              Answer("Capture", sMessage, "Cancel"), _
              Press("Cancel"))
    End Sub

End Class
