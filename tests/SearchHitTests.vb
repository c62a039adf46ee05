''' <summary>Jobs 11, 12 and 15: a fingerprint-search hit, paging through the hits, Cancel.</summary>
Public Class SearchHitTests

    ''' <summary>clsBrinoFen as job 11 starts it: the first hit's fields, values and front image.</summary>
    Friend Shared Function FirstHit(ByVal sData As String) As clsBrinoFen
        ' The front image's bytes and length are passed together, as job 11 supplies them.
        Dim oImage() As Byte = IO.File.ReadAllBytes(SampleFile("hit1.jpg"))
        ' Count 3 matches the three fields and values. Notes uses a bare line feed, which the
        ' screen must show as CR LF. NumHits 2 and SearchKey "S1" drive the paging tests.
        Return New clsBrinoFen With {.CommURL = sData, .FingerLookupEx = True, .FingerLookupExCount = 3, _
            .FingerLookupExFields = {"Name", "Sex", "Notes"}, _
            .FingerLookupExValues = {"Jane Roe", "Female", "Seen at the north gate." & vbLf & "Carried a red bag."}, _
            .FingerLookupExFrontImageByteArray = oImage, .FingerLookupExFrontImageLength = oImage.Length, _
            .SearchKey = "S1", .NumHits = 2}
    End Function

    <Fact>
    Public Sub Job11_ShowsTheHitWithItsImageAndTheVerifyResponseOnce()
        ' The ftFPSearch "Verified" box must be answered before the screen counts as ready.
        Drive(FirstHit(CopySample()), _
              Answer("ftFPSearch", "Verified"), _
              Check(Sub(f)
                        Assert.Equal({"Data", "Notes", "Image"}, PageTitles(f))
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                        Assert.IsType(Of TextBox)(Input(f, "Sex"))
                        Assert.Equal("Female", Input(f, "Sex").Text)
                        Assert.Equal("Seen at the north gate." & vbCrLf & "Carried a red bag.", Input(f, "Notes").Text)
                        Assert.NotNull(Picture(f, "Image"))
                        ' The label counts from 1 up to NumHits and must sit wholly inside the
                        ' client area.
                        Assert.Equal("Hit 1 of 2", HitLabel(f).Text)
                        Assert.True(HitLabel(f).Bottom <= f.ClientSize.Height)
                        ' Unlike FPSearchHit mode, a fingerprint-search hit shows no Save button.
                        Assert.False(Find(Of Button)(f, "Save").Visible)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job15_CancelClosesTheScreenAndLeavesOKFalse()
        Dim oBrinoFen As clsBrinoFen = FirstHit(CopySample())
        ' After Cancel, OK stays False and no visible form remains open.
        Drive(oBrinoFen, Answer("ftFPSearch", "Verified"), Press("Cancel"))
        Assert.False(oBrinoFen.OK)
        Assert.Empty(OpenForms())
    End Sub

    <Fact>
    Public Sub Job12_PagesThroughTheHitsWithinOneAndN()
        Dim oBrinoFen As clsBrinoFen = FirstHit(CopySample())
        ' The first hit's passed name is overwritten here. "<" on hit 1 must keep it, but
        ' returning from hit 2 must show the fetched "Jane Roe".
        oBrinoFen.FingerLookupExValues(0) = "J. Roe, as passed"
        oBrinoFen.CompareImageByteArray = IO.File.ReadAllBytes(SampleFile("face.jpg"))
        oBrinoFen.CompareImageLength = oBrinoFen.CompareImageByteArray.Length
        ' Each page turn starts from the Comp Image tab, whose picture is rebuilt with the hit.
        Dim oOnCompImage As Func(Of Boolean) = Check(Sub(f) Tabs(f).SelectedIndex = Array.IndexOf(PageTitles(f), "Comp Image"))
        ' Trace: "<" on hit 1 stays put, ">" fetches hit 2, ">" again stays on 2, "<" fetches hit
        ' 1 again, and Refresh Data replaces typed text with fetched values.
        Drive(oBrinoFen, _
              Answer("ftFPSearch", "Verified"), _
              Press("<"), Check(Sub(f) Assert.Equal("J. Roe, as passed", Input(f, "Name").Text)), _
              oOnCompImage, Press(">"), _
              Check(Sub(f)
                        ' Hit 2 has an extra Age field that the first hit lacked.
                        Assert.Equal({"John Doe", "Male", "41"}, {"Name", "Sex", "Age"}.Select(Function(p) Input(f, p).Text))
                        Assert.Equal("Hit 2 of 2", HitLabel(f).Text)
                        ' A page turn made from Comp Image must leave the Image tab selected, with
                        ' Comp Image rebuilt.
                        Assert.Equal("Image", Tabs(f).SelectedTab.Text)
                        Assert.NotNull(Picture(f, "Comp Image"))
                    End Sub), _
              Press(">"), Check(Sub(f) Assert.Equal("Hit 2 of 2", HitLabel(f).Text)), _
              oOnCompImage, Press("<"), Check(Sub(f) Assert.Equal("Jane Roe", Input(f, "Name").Text)), _
              Check(Sub(f) Input(f, "Name").Text = "typed over"), _
              oOnCompImage, Menu("Refresh Data"), _
              Check(Sub(f)
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                        Assert.Equal("Hit 1 of 2", HitLabel(f).Text)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job12_TrainingFetchesNothingAndAMissingHitKeepsTheShownOne()
        Dim oBrinoFen As clsBrinoFen = FirstHit(CopySample())
        ' In Training mode, ">" moves the label to hit 2 but must fetch nothing, so hit 1's values
        ' stay shown.
        oBrinoFen.Training = True
        Drive(oBrinoFen, _
              Answer("ftFPSearch", "Verified"), _
              Press(">"), _
              Check(Sub(f)
                        Assert.Equal("Hit 2 of 2", HitLabel(f).Text)
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                    End Sub), _
              Press("Cancel"))
        oBrinoFen = FirstHit(CopySample())
        ' The sample has no third hit for "S1", so the second ">" must give the message while
        ' label and values stay on hit 2.
        oBrinoFen.NumHits = 3
        Drive(oBrinoFen, _
              Answer("ftFPSearch", "Verified"), _
              Press(">"), Press(">"), _
              Answer("Capture", "Search hit 3 not found for key S1"), _
              Check(Sub(f)
                        Assert.Equal("Hit 2 of 3", HitLabel(f).Text)
                        Assert.Equal("John Doe", Input(f, "Name").Text)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub FingerLookupAndFPSearchHitShowTheRecordWithTheResponseOnce()
        For Each sMode As String In {"FingerLookup", "FPSearchHit"}
            Dim oBrinoFen As clsBrinoFen = StoredRecord(CopySample())
            ' Each mode flag is set by name through reflection, so one loop covers both modes.
            GetType(clsBrinoFen).GetProperty(sMode).SetValue(oBrinoFen, True)
            Drive(oBrinoFen, _
                  Answer("ftFPSearch", "Verified"), _
                  Check(Sub(f)
                            Assert.Equal("Jane Roe", Input(f, "Name").Text)
                            ' Save must be visible only in FPSearchHit mode.
                            Assert.Equal(sMode = "FPSearchHit", Find(Of Button)(f, "Save").Visible)
                        End Sub), _
                  Press("Cancel"))
        Next
    End Sub

End Class
