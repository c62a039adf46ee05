' Stand-in for the suite's capture screens (MUGPDAImportUI, MUGPDAIFImportUI). The camera and the
' fingerprint reader are devices: here a file dialog picks the image, and an input box names the
' finger. The capture is either handed back to the caller or imported as a new object of the record.
Namespace MUGPDAIFImportUI

    Public Class clsIFImportUI
        Public Enum MUGPDAImageType
            FromCamera
        End Enum
    End Class

End Namespace

Namespace MUGPDAImportUI

    Public Class clsImportUI
        Public Enum MUGPDAImportType
            Facial
            Fingerprint
        End Enum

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
        Public Property F_ID As String = ""
        Public Property FI_ID As String = ""
        Public Property Compress As Boolean
        Public Property Local As Boolean
        Public Property ImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType
        Public Property DisplayType As MUGPDAImportType
        Public Property ReturnImageByteArrayToCaller As Boolean
        Public ReadOnly Property ImageByteArray As Byte()
        Public ReadOnly Property Finger As String = ""

        Private m_sFile As String = ""

        ''' <summary>False when the capture is cancelled or can't be stored.</summary>
        Public Function Display() As Boolean
            Using oDialog As New OpenFileDialog
                If oDialog.ShowDialog() <> DialogResult.OK Then Return False
                m_sFile = oDialog.FileName
            End Using
            If DisplayType = MUGPDAImportType.Fingerprint Then
                _Finger = Trim(InputBox("Finger (e.g. RightIndex):", "Finger"))
                If Finger = "" Then Return False
            End If
            Try
                _ImageByteArray = System.IO.File.ReadAllBytes(m_sFile)
                If ReturnImageByteArrayToCaller Then Return True

                Dim oData As DataSet = LoadData(CommURL)
                Dim sCategoryCode As String = ""
                Dim sPrompt As String = ""
                For Each oField As DataRow In Pick(oData, "ObjectFields", "F_ID", F_ID)
                    sCategoryCode = ColumnValue(oField, "ObjectCategoryCode")
                    sPrompt = ColumnValue(oField, "Prompt")
                Next
                AddRow(oData, "Objects", "O_ID", NewId(), _
                       "R_ID", If(R_ID <> "", R_ID, Parent_R_ID), "D_ID", D_ID, "F_ID", F_ID, "Finger", Finger, _
                       "ObjectCategoryCode", sCategoryCode, "Prompt", sPrompt, _
                       "ObjectFormatCode", GetImageTypeFileExtension(), "Blob", Convert.ToBase64String(ImageByteArray))
                SaveData(oData, CommURL)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Import")
                Return False
            End Try
        End Function

        Public Function GetImageTypeFileExtension() As String
            Return System.IO.Path.GetExtension(m_sFile).TrimStart("."c)
        End Function
    End Class

End Namespace
