''' <summary>Jobs 4, 5 and 10: save a record locally, open it, verify a finger against its local template.</summary>
Public Class LocalRecordTests

    ''' <summary>
    ''' Every test in this class uses this one path, an ldb folder beside the assembly holding
    ''' clsBrinoFen with the sample R_ID as file name. So SaveLocal deletes it first, and Driver
    ''' turns off parallel tests.
    ''' </summary>
    Private ReadOnly m_sLocalFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(clsBrinoFen).Assembly.Location), "ldb", SampleR_ID & ".ldb")

    ''' <summary>
    ''' Each label column of a local line is 128 characters wide, padded with spaces.
    ''' </summary>
    Private Function Pad(ByVal sText As String) As String
        Return sText.PadRight(128)
    End Function

    ''' <summary>Job 4 as a person does it: Save Local on job 1's screen, after the given steps.</summary>
    Private Sub SaveLocal(ByVal ParamArray oFirstSteps() As Func(Of Boolean))
        ' Deleting first means the checks read only what this run wrote, never a file left by an
        ' earlier test.
        If IO.File.Exists(m_sLocalFile) Then IO.File.Delete(m_sLocalFile)
        ' Save Local and Cancel are appended after the given steps, so the file is written and
        ' then the screen closes, letting Display and Drive return.
        Drive(StoredRecord(CopySample()), oFirstSteps.Concat({Press("Save Local"), Press("Cancel")}).ToArray())
    End Sub

    Private Function LocalRecord(Optional ByVal sR_ID As String = SampleR_ID) As clsBrinoFen
        ' No CommURL is given, so a local record must load from its ldb file alone.
        Return New clsBrinoFen With {.D_ID = "1", .Local = True, .R_ID = sR_ID}
    End Function

    <Fact>
    Public Sub Job4_WritesTheFieldsImageAndTemplatesBesideTheLibrary()
        SaveLocal()
        Dim sJpg As String = m_sLocalFile & ".jpg"
        Dim sTemplate As String = m_sLocalFile & ".RightIndex.bmp.tmpl"
        Dim sLines() As String = IO.File.ReadAllLines(m_sLocalFile)
        Assert.Equal(Pad("R_ID") & SampleR_ID, sLines(0))
        ' A field line has four padded columns (name, prompt, type, length) and then the value.
        ' For example, Name is 4 × 128 = 512 characters before "Jane Roe".
        Assert.Equal(Pad("Name") & Pad("Name") & Pad("Alphanumeric") & Pad("40") & "Jane Roe", sLines(1))
        Assert.Equal(Pad("Sex") & Pad("Sex") & Pad("SingleSelectList") & Pad("10") & "F", sLines(4))
        Assert.Equal(Pad("Notes") & Pad("Notes") & Pad("Alphanumeric") & Pad("500") & "Seen at the north gate. Carried a red bag.", sLines(6))
        ' Only the first 256 characters, the two label columns, are compared on the image and
        ' template lines.
        Assert.Equal(Pad("DWPEXPORTIMAGE") & Pad("FaceFront"), sLines(7).Substring(0, 256))
        Assert.Equal(Pad("DWPEXPORTTEMPLATE") & Pad("RightIndex"), sLines(8).Substring(0, 256))
        ' A lone "Z" ends the file, giving 10 lines in all: R_ID, six field lines, image, template
        ' and the end line.
        Assert.Equal("Z", sLines(9))
        Assert.Equal(10, sLines.Length)
        Assert.Equal(IO.File.ReadAllBytes(SampleFile("face.jpg")), IO.File.ReadAllBytes(sJpg))
        ' The template file beside the ldb must carry print.jpg's bytes unchanged.
        Assert.Equal(IO.File.ReadAllBytes(SampleFile("print.jpg")), IO.File.ReadAllBytes(sTemplate))
    End Sub

    <Fact>
    Public Sub Job4_AfterViewingTheImagesStillWritesTheFrontView()
        ' Opening and closing the image viewer first must not stop Save Local from writing the
        ' front view.
        SaveLocal(Menu("Images", "View"), OnDialog("Images", Sub(f) Click(Find(Of Button)(f, "Close"))))
        Assert.Equal(IO.File.ReadAllBytes(SampleFile("face.jpg")), IO.File.ReadAllBytes(m_sLocalFile & ".jpg"))
    End Sub

    <Fact>
    Public Sub Job5_OpensTheLocalRecordAsTextWithItsImage()
        SaveLocal()
        Drive(LocalRecord(), _
              Check(Sub(f)
                        ' Opened locally, the pages are Data, "2" and Image; there is no Notes
                        ' page as in a search hit.
                        Assert.Equal({"Data", "2", "Image"}, PageTitles(f))
                        Assert.Equal("Jane Roe", Input(f, "Name").Text)
                        ' Locally, Sex is a plain TextBox holding the stored "F" rather than a
                        ' list.
                        Assert.IsType(Of TextBox)(Input(f, "Sex"))
                        Assert.Equal("F", Input(f, "Sex").Text)
                        Assert.Equal("Seen at the north gate. Carried a red bag.", Input(f, "Notes").Text)
                        Assert.NotNull(Picture(f, "Image"))
                        ' Neither save button may be visible for a local record, while Finger
                        ' Verify must stay enabled.
                        Assert.False(Find(Of Button)(f, "Save").Visible Or Find(Of Button)(f, "Save Local").Visible)
                        Assert.True(MenuItem(f, "Finger", "Verify").Enabled)
                    End Sub), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job5_ReadsAFieldWhosePromptStartsWithZAndAFileCutShortOfItsEndLine()
        ' A record id other than the sample's keeps this hand-written file apart from the one
        ' SaveLocal writes.
        Const sR_ID As String = "{0C5D7A12-4E3B-4F6A-8B2C-1D9E0F3A5B77}"
        Dim sFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(m_sLocalFile), sR_ID & ".ldb")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        ' The file has no closing "Z" line, and Zone begins with Z like that end line, so the
        ' reader must keep reading field lines until the file ends.
        IO.File.WriteAllLines(sFile, {Pad("R_ID") & sR_ID, _
                                      Pad("Zone") & Pad("Zone") & Pad("Alphanumeric") & Pad("10") & "North", _
                                      Pad("Name") & Pad("Name") & Pad("Alphanumeric") & Pad("40") & "Jane Roe"})
        Drive(LocalRecord(sR_ID), _
              Check(Sub(f) Assert.Equal({"North", "Jane Roe"}, {Input(f, "Zone").Text, Input(f, "Name").Text})), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job10_VerifiesAFingerAgainstTheLocalTemplate()
        SaveLocal()
        ' Verification uses only the template SaveLocal wrote: print.jpg must match and print2.jpg
        ' must not.
        Drive(LocalRecord(), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print.jpg")), TypeIn("Finger", "RightIndex"), _
              Answer("ftVeriPad", "Verified"), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print2.jpg")), TypeIn("Finger", "RightIndex"), _
              Answer("ftVeriPad", "Not verified"), _
              Press("Cancel"))
    End Sub

    <Fact>
    Public Sub Job10_AFingerOrRecordWithNoLocalFileGivesItsMessage()
        SaveLocal()
        ' SaveLocal wrote a template only for RightIndex, so LeftThumb has no file beside the ldb.
        Drive(LocalRecord(), _
              Menu("Finger", "Verify"), PickFile(SampleFile("print.jpg")), TypeIn("Finger", "LeftThumb"), _
              Answer("Capture", "Template does not exist in local database for that finger (LeftThumb)."), _
              Press("Cancel"))
        ' With no ldb file, the message comes while the record opens, before any step on the
        ' capture screen.
        Drive(LocalRecord("{NO-SUCH-RECORD}"), _
              OnDialog("Capture", Sub(f)
                                      Assert.StartsWith("Local data file does not exist (", MessageText(f))
                                      Assert.EndsWith("{NO-SUCH-RECORD}.ldb).", MessageText(f))
                                      Click(Find(Of Button)(f, "OK"))
                                  End Sub), _
              Function()
                  ' Capture() needs tab pages, which the screen may lack after a failed load. So
                  ' this step waits only until the capture screen stands alone, then presses
                  ' Cancel.
                  Dim oCapture As frmCapture = OpenForms().OfType(Of frmCapture)().SingleOrDefault()
                  If oCapture Is Nothing OrElse OpenForms().Count > 1 Then Return False
                  Click(Find(Of Button)(oCapture, "Cancel"))
                  Return True
              End Function)
    End Sub

End Class
