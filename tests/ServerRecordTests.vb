''' <summary>Jobs 1-3: open a stored record, open a new record, save a record; the rules they rest on.</summary>
Public Class ServerRecordTests

    ''' <summary>
    ''' Single throws when the record has no value for the tag or has it twice, so every assertion
    ''' built on this helper also checks that the tag was stored exactly once.
    ''' </summary>
    Private Function Value(ByVal sData As String, ByVal sR_ID As String, ByVal sTag As String) As String
        Return Rows(sData, "RecordValues").Where(Function(r) r("R_ID") = sR_ID And r("Tag") = sTag).Select(Function(r) CStr(r("Value"))).Single()
    End Function

    ''' <summary>
    ''' Items are matched by their display text. An unknown item makes FindIndex return -1, and
    ''' setting SelectedIndex to -1 clears the selection instead of failing. A control that is not a
    ''' ComboBox fails the cast.
    ''' </summary>
    Private Sub Choose(ByVal oList As Control, ByVal sItem As String)
        With CType(oList, ComboBox)
            .SelectedIndex = .Items.Cast(Of Object)().ToList().FindIndex(Function(o) o.ToString() = sItem)
        End With
    End Sub

    <Fact>
    Public Sub Job1_OpensTheStoredRecordWithItsValuesImageAndRights()
        Dim sData As String = CopySample()
        Drive(StoredRecord(sData), _
              Check(Sub(f)
                        Assert.Equal({"Data", "Notes", "Image"}, PageTitles(f))
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                        Assert.Equal("34", Input(f, "Age").Text)
                        Assert.Equal("1990-04-12", Input(f, "Date of Birth").Text)
                        Assert.Equal("Female", CType(Input(f, "Sex"), ComboBox).SelectedItem.ToString())
                        ' The list starts with an empty entry, which lets the user leave Sex
                        ' unset.
                        Assert.Equal({"", "Female", "Male"}, CType(Input(f, "Sex"), ComboBox).Items.Cast(Of Object)().Select(Function(o) o.ToString()))
                        Assert.Equal("Seen at the north gate." & vbCrLf & "Carried a red bag.", Input(f, "Notes").Text)
                        ' Input throws KeyNotFoundException for a label without a control, so this
                        ' confirms that Case Number is not shown on the form.
                        Assert.Throws(Of KeyNotFoundException)(Function() Input(f, "Case Number"))
                        Assert.NotNull(Picture(f, "Image"))
                        ' The non-short-circuit And reads all three properties. Save Local is
                        ' checked for visibility only, not for being enabled.
                        Assert.True(Find(Of Button)(f, "Save").Enabled And Find(Of Button)(f, "Cancel").Enabled And Find(Of Button)(f, "Save Local").Visible)
                        Assert.True(MenuItem(f, "Images", "Add").Enabled And MenuItem(f, "Images", "View").Enabled)
                        Assert.True(MenuItem(f, "Finger", "Enroll").Enabled And MenuItem(f, "Finger", "Verify").Enabled)
                    End Sub), _
              Press("Cancel"))
        ' Single requires that opening and cancelling wrote exactly one Log row into this copy of
        ' the data.
        Dim oLog As DataRow = Rows(sData, "Log").Single()
        Assert.Equal({"HQ", "demo", "ObjectView", "{0B7E5D21-3C4F-4A8B-9D12-6E5F4A3B2C10}"}, _
                     {oLog("LocationCode"), oLog("UserName"), oLog("ActivityCode"), oLog("O_ID")})
    End Sub

    <Fact>
    Public Sub Job1_ViewerMayCancelButNotSave()
        Drive(StoredRecord(CopySample(), "viewer"), _
              Check(Sub(f)
                        Assert.False(Find(Of Button)(f, "Save").Enabled)
                        Assert.True(Find(Of Button)(f, "Cancel").Enabled)
                        ' The Or makes the assertion fail if either Add or Enroll is enabled for
                        ' this user.
                        Assert.False(MenuItem(f, "Images", "Add").Enabled Or MenuItem(f, "Finger", "Enroll").Enabled)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job1_LoadsTheFieldsWhenPalmFieldsIsEmpty()
        Dim oBrinoFen As clsBrinoFen = StoredRecord(CopySample())
        ' An empty Collection checks that the fields still build and load when PalmFields holds
        ' nothing.
        oBrinoFen.PalmFields = New Collection
        Drive(oBrinoFen, Check(Sub(f) Assert.Equal("Jane Roe", Input(f, "Name").Text)), Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job2_CreatesANewRecordAndShowsThePrefill()
        Dim sData As String = CopySample()
        Dim oBrinoFen As clsBrinoFen = StoredRecord(sData)
        ' Clearing both ids makes the open create a new record instead of loading the sample.
        oBrinoFen.R_ID = ""
        oBrinoFen.Top_R_ID = ""
        Drive(oBrinoFen, Check(Sub(f) Assert.Equal("New", Input(f, "Status").Text)), Press("Cancel"))
        ' The new record is the only Records row whose R_ID differs from SampleR_ID.
        Dim oRecord As DataRow = Rows(sData, "Records").Single(Function(r) r("R_ID") <> SampleR_ID)
        ' The id must be 36 characters of uppercase hex and dashes, wrapped in braces.
        Assert.Matches("^\{[0-9A-F-]{36}\}$", CStr(oRecord("R_ID")))
        ' A new record is its own top record, so Top_R_ID repeats its R_ID.
        Assert.Equal({"1", oRecord("R_ID")}, {oRecord("D_ID"), oRecord("Top_R_ID")})
        ' The prefilled Status is stored in RecordValues, not only shown on screen.
        Assert.Equal("New", Value(sData, oRecord("R_ID"), "Status"))
    End Sub

    <Fact>
    Public Sub Job3_SavesTheEnteredValuesAndShowsThePostFill()
        Dim sData As String = CopySample()
        Dim oBrinoFen As clsBrinoFen = StoredRecord(sData)
        ' Unlike Job2, only R_ID is cleared and Top_R_ID keeps the sample's value.
        oBrinoFen.R_ID = ""
        Drive(oBrinoFen, _
              Check(Sub(f)
                        Input(f, "Name").Text = "Max Roe"
                        Input(f, "Age").Text = "7"
                        Choose(Input(f, "Sex"), "Male")
                    End Sub), _
              Press("Save"), _
              Check(Sub(f)
                        ' After the save the form shows the post-fill Status, and the entered Sex
                        ' stays selected.
                        Assert.Equal("Saved", Input(f, "Status").Text)
                        Assert.Equal("Male", CType(Input(f, "Sex"), ComboBox).SelectedItem.ToString())
                    End Sub), _
              Press("Cancel"))
        Dim sR_ID As String = Rows(sData, "Records").Single(Function(r) r("R_ID") <> SampleR_ID)("R_ID")
        ' Sex is stored as the code "M" while the combo displays "Male".
        Assert.Equal({"Max Roe", "7", "M", "Saved"}, {"Name", "Age", "Sex", "Status"}.Select(Function(t) Value(sData, sR_ID, t)))
    End Sub

    <Fact>
    Public Sub Job3_ARequiredFieldOrABadNumberGivesItsMessageAndKeepsTheScreen()
        Dim sData As String = CopySample()
        ' Each rejected save is followed by an Answer step that expects the Capture message. The
        ' next Check then runs on the same form.
        Drive(StoredRecord(sData), _
              Check(Sub(f) Input(f, "Name").Text = ""), _
              Press("Save"), _
              Answer("Capture", "Please fill in required field: Name"), _
              Check(Sub(f)
                        ' The stored Name is still the sample's, so the failed save wrote nothing.
                        Assert.Equal("Jane Roe", Value(sData, SampleR_ID, "Name"))
                        Input(f, "Name").Text = "Jane Roe"
                        ' A non-numeric Age fails the number check once Name is filled again.
                        Input(f, "Age").Text = "thirty"
                    End Sub), _
              Press("Save"), _
              Answer("Capture", "Age must be a number."), _
              Press("Cancel"))
    End Sub

End Class
