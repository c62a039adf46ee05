' Stand-in for the suite's image screen (MUGPDAImageUI): a modal window listing the record's images;
' picking one shows its picture, fetched from the data service.
Namespace MUGPDAImageUI

    Public Class clsMUGPDAImageUI
        Public Property CommURL As String = ""
        Public Property SQLServer As String = ""
        Public Property DSN As String = ""
        Public Property DBUserName As String = ""
        Public Property DBPassword As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property Site As String = ""
        Public Property SI_ID As String = ""
        Public Property Top_D_ID As String = ""
        Public Property Parent_D_ID As String = ""
        Public Property D_ID As String = ""
        Public Property Top_R_ID As String = ""
        Public Property Parent_R_ID As String = ""
        Public Property R_ID As String = ""
        Public Property RecordDB As MUGPDARecordDB.clsMUGPDARecordDB
        Public Property ImageFields As Collection
        Public Property Images As Collection

        Public Sub Display()
            Dim oForm As New Form With {.Text = "Images", .ClientSize = New Size(234, 272), .StartPosition = FormStartPosition.CenterScreen}
            Dim lstImages As New ListBox With {.Location = New Point(8, 8), .Size = New Size(218, 60)}
            Dim pbImage As New PictureBox With {.Location = New Point(8, 72), .Size = New Size(218, 160), .SizeMode = PictureBoxSizeMode.Zoom}
            Dim btnClose As New Button With {.Text = "Close", .Location = New Point(170, 240), .Size = New Size(56, 24), .DialogResult = DialogResult.Cancel}
            oForm.Controls.AddRange({lstImages, pbImage, btnClose})
            oForm.CancelButton = btnClose

            For Each oImage As MUGPDAClass.clsObject In Images
                lstImages.Items.Add(If(oImage.ObjectCategoryDesc <> "", oImage.ObjectCategoryDesc, oImage.Prompt))
            Next

            AddHandler lstImages.SelectedIndexChanged, _
                Sub()
                    Dim oImage As MUGPDAClass.clsObject = Images(lstImages.SelectedIndex + 1)
                    Dim oComm As New MUGPDACommXML.clsMUGPDACommXML With {.CommURL = CommURL}
                    If oComm.RetrieveBlob(Site, UserName, oImage.O_ID, oImage.IsBlobRetrieved, oImage.Blob) <> 0 Then
                        MsgBox(oComm.LastError, MsgBoxStyle.OkOnly, oForm.Text)
                        Exit Sub
                    End If
                    pbImage.Image = New Bitmap(New System.IO.MemoryStream(oImage.Blob))
                End Sub

            oForm.ShowDialog()
            oForm.Dispose()
        End Sub
    End Class

End Namespace
