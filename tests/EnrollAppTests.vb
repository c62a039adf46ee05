''' <summary>Job 14: the enrollment-app entry, and Cancel on it.</summary>
Public Class EnrollAppTests

    ''' <summary>
    ''' Each call copies the sample data afresh, so the two tests never share a file. The values
    ''' "as" and "passed" let the Cancel test tell untouched values from entered ones.
    ''' </summary>
    Private Function Entry() As clsBrinoFen
        Return New clsBrinoFen With {.CommURL = CopySample(), .Site = "HQ", .D_ID = "1", .EnrollApp = True, _
                                     .FingerLookupExCount = 2, .FingerLookupExFields = {"Name", "Sex"}, .FingerLookupExValues = {"as", "passed"}}
    End Function

    <Fact>
    Public Sub Job14_HandsTheEnteredValuesBackWithOK()
        Dim oBrinoFen As clsBrinoFen = Entry()
        Drive(oBrinoFen, _
              Check(Sub(f)
                        Input(f, "Name").Text = "Ann Lee"
                        With CType(Input(f, "Sex"), ComboBox)
                            ' Sex is picked by its text "Female", yet the first test expects "2"
                            ' back, so OK must hand back the list item's stored value rather than
                            ' the text shown.
                            .SelectedIndex = .FindStringExact("Female")
                        End With
                    End Sub), _
              Press("Save/Close"))
        Assert.True(oBrinoFen.OK)
        Assert.Equal({"Ann Lee", "2"}, oBrinoFen.FingerLookupExValues)
    End Sub

    <Fact>
    Public Sub Job14_CancelLeavesOKFalseAndTheValuesAsPassed()
        Dim oBrinoFen As clsBrinoFen = Entry()
        Drive(oBrinoFen, Check(Sub(f) Input(f, "Name").Text = "Ann Lee"), Press("Cancel"))
        ' Name was typed over before Cancel, so OK must stay False and the array must still hold
        ' exactly what was passed in.
        Assert.False(oBrinoFen.OK)
        Assert.Equal({"as", "passed"}, oBrinoFen.FingerLookupExValues)
    End Sub

End Class
