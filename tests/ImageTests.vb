''' <summary>Jobs 6, 7 and 13: view the record's images, add an image, compare images.</summary>
Public Class ImageTests

    ''' <summary>A step that picks a field in the image field list, once it is filled.</summary>
    Private Function ChooseField(ByVal sPrompt As String) As Func(Of Boolean)
        ' Returning False makes Drive call this step again on the next timer tick, so it simply
        ' waits until the dialog is ready.
        Return Function()
                   Dim oDialog As frmChooseImageField = OpenForms().OfType(Of frmChooseImageField)().SingleOrDefault()
                   ' OK stays disabled until the list is filled, so waiting for it prevents
                   ' picking from an empty list.
                   If oDialog Is Nothing OrElse Not Find(Of Button)(oDialog, "OK").Enabled Then Return False
                   Dim lstFields As ListBox = oDialog.Controls.OfType(Of ListBox)().Single()
                   ' Both fields are offered even though Front View already holds an image; the
                   ' refusal only comes after a full field is chosen.
                   Assert.Equal({"Front View", "Tattoo"}, lstFields.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
                   lstFields.SelectedIndex = lstFields.FindStringExact(sPrompt)
                   ' The click goes through BeginInvoke, so the file dialog it opens can run its
                   ' own message loop.
                   Click(Find(Of Button)(oDialog, "OK"))
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub Job6_ListsTheImagesAndShowsThePickedOne()
        Drive(StoredRecord(CopySample()), _
              Menu("Images", "View"), _
              OnDialog("Images", Sub(f)
                                     Dim lstImages As ListBox = f.Controls.OfType(Of ListBox)().Single()
                                     ' The sample record's two stored images are listed by name in
                                     ' this order, so index 1 is the fingerprint.
                                     Assert.Equal({"Front View", "Fingerprint"}, lstImages.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
                                     lstImages.SelectedIndex = 1
                                     Dim oShown As Image = f.Controls.OfType(Of PictureBox)().Single().Image
                                     ' The shown image is compared with print.jpg only by pixel
                                     ' size.
                                     Assert.Equal(New Bitmap(SampleFile("print.jpg")).Size, oShown.Size)
                                     Click(Find(Of Button)(f, "Close"))
                                 End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job7_AddsAnImageToAFreeFieldAndRefusesAFullOne()
        Dim sData As String = CopySample()
        Drive(StoredRecord(sData), _
              Menu("Images", "Add"), ChooseField("Tattoo"), PickFile(SampleFile("tattoo.jpg")), _
              Menu("Images", "Add"), ChooseField("Front View"), _
              Answer("Capture", "An Image is already stored in that Field.  The image must be deleted before another can be taken."), _
              Press("Cancel"))
        Dim oObjects As List(Of DataRow) = Rows(sData, "Objects")
        ' The sample holds two Objects rows. The refused Front View must add none, so the count is
        ' 3 and the tattoo is the last row.
        Assert.Equal(3, oObjects.Count)
        Dim oTattoo As DataRow = oObjects(2)
        ' D_ID "2" and F_ID "11" differ from the record's own D_ID "1"; they are the values the
        ' test expects for the Tattoo field.
        Assert.Equal({SampleR_ID, "2", "11", "Tattoo", "Tattoo", "jpg"}, _
                     {"R_ID", "D_ID", "F_ID", "ObjectCategoryCode", "Prompt", "ObjectFormatCode"}.Select(Function(c) oTattoo(c)))
        Assert.Equal(IO.File.ReadAllBytes(SampleFile("tattoo.jpg")), Convert.FromBase64String(oTattoo("Blob")))
    End Sub

    <Fact>
    Public Sub Job13_ComparesTheCompareImageWithTheHitsFrontView()
        ' This reuses job 11's first-hit setup and adds a compare image; its length is set to
        ' match the byte array.
        Dim oBrinoFen As clsBrinoFen = SearchHitTests.FirstHit(CopySample())
        oBrinoFen.CompareImageByteArray = IO.File.ReadAllBytes(SampleFile("face.jpg"))
        oBrinoFen.CompareImageLength = oBrinoFen.CompareImageByteArray.Length
        Drive(oBrinoFen, _
              Answer("ftFPSearch", "Verified"), _
              Check(Sub(f)
                        ' With a compare image supplied, a fourth page, Comp Image, follows the
                        ' three pages of job 11.
                        Assert.Equal({"Data", "Notes", "Image", "Comp Image"}, PageTitles(f))
                        Assert.NotNull(Picture(f, "Comp Image"))
                    End Sub), _
              Menu("Images", "Compare"), _
              OnDialog("Compare", Sub(f)
                                      Dim oPictures = f.Controls.OfType(Of PictureBox)().ToList()
                                      ' The Compare dialog must show exactly two pictures, each
                                      ' visible and holding an image; And evaluates both sides.
                                      Assert.All(oPictures, Sub(p) Assert.True(p.Visible And p.Image IsNot Nothing))
                                      Assert.Equal(2, oPictures.Count)
                                      Click(Find(Of Button)(f, "OK"))
                                  End Sub), _
              Press("Cancel"))
    End Sub

End Class
