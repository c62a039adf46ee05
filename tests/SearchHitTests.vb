''' <summary>Jobs 11, 12 and 15: a fingerprint-search hit, paging through the hits, Cancel.</summary>
Public Class SearchHitTests

    ''' <summary>clsBrinoFen as job 11 starts it: the first hit's fields, values and front image.</summary>
    Friend Shared Function FirstHit(ByVal sData As String) As clsBrinoFen
        Dim oImage() As Byte = IO.File.ReadAllBytes(SampleFile("hit1.jpg"))
        Return New clsBrinoFen With {.CommURL = sData, .FingerLookupEx = True, .FingerLookupExCount = 3, _
            .FingerLookupExFields = {"Name", "Sex", "Notes"}, _
            .FingerLookupExValues = {"Jane Roe", "Female", "Seen at the north gate." & vbLf & "Carried a red bag."}, _
            .FingerLookupExFrontImageByteArray = oImage, .FingerLookupExFrontImageLength = oImage.Length, _
            .SearchKey = "S1", .NumHits = 2}
    End Function

    <Fact>
    Public Sub Job11_ShowsTheHitWithItsImageAndTheVerifyResponseOnce()
        Drive(FirstHit(CopySample()), _
              Answer("ftFPSearch", "Verified"), _
              Check(Sub(f)
                        Assert.Equal({"Data", "Notes", "Image"}, PageTitles(f))
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                        Assert.IsType(Of TextBox)(Input(f, "Sex"))
                        Assert.Equal("Female", Input(f, "Sex").Text)
                        Assert.Equal("Seen at the north gate." & vbCrLf & "Carried a red bag.", Input(f, "Notes").Text)
                        Assert.NotNull(Picture(f, "Image"))
                        Assert.Equal("Hit 1 of 2", HitLabel(f).Text)
                        Assert.True(HitLabel(f).Bottom <= f.ClientSize.Height)
                        Assert.False(Find(Of Button)(f, "Save").Visible)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job15_CancelClosesTheScreenAndLeavesOKFalse()
        Dim oBrinoFen As clsBrinoFen = FirstHit(CopySample())
        Drive(oBrinoFen, Answer("ftFPSearch", "Verified"), Press("Cancel"))
        Assert.False(oBrinoFen.OK)
        Assert.Empty(OpenForms())
    End Sub

End Class
