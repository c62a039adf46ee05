''' <summary>
''' Shows two images held as byte arrays side by side in a modal dialog: the compare image on the
''' left and the current capture on the right. Display stores the arrays and lengths in fields and
''' calls ShowDialog, and Load runs DisplayInit. DisplayInit calls PlaceControls first, because it
''' records the shared image area in the m_lImages fields, and DisplayImages then uses that area to
''' size and centre each picture box. Failures are shown in a message box built from m_sLastError,
''' and the OK button and menu item both dispose the bitmaps before closing.
''' </summary>
Public Class frmCompare
    Private m_oCompareImage() As Byte   ' Enrollment Image
    Private m_lCompareImageLength As Long = 0
    Private m_oImage() As Byte          ' Current Capture Image
    Private m_lImageLength As Long = 0
    Private m_lImagesTop As Long = 0
    Private m_lImagesLeft As Long = 0
    Private m_lImagesWidth As Long = 0
    Private m_lImagesHeight As Long = 0
    Private m_sLastError As String = ""

    ''' <summary>
    ''' Returns only after the dialog closes; the lengths serve only as a gate, since nothing is
    ''' drawn unless both are greater than zero.
    ''' </summary>
    Public Sub Display(ByRef oCompareImage() As Byte, ByVal lCompareImageLength As Long, ByRef oImage() As Byte, ByVal lImageLength As Long)
        m_oCompareImage = oCompareImage
        m_lCompareImageLength = lCompareImageLength
        m_oImage = oImage
        m_lImageLength = lImageLength

        Me.ShowDialog()

    End Sub

    Private Sub frmCompare_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call DisplayInit()
    End Sub

    Private Sub DisplayInit()
        Dim iResult As Integer

        On Error GoTo ErrorHandler

        Call PlaceControls()

        iResult = DisplayImages()
        If iResult Then
            '*** Can't easily get back to the CaptureForm, so display an error if this fails
            MsgBox(m_sLastError, , Me.Text)
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        MsgBox("Error (DisplayInit): " & Err.Number & " - " & Err.Description, , Me.Text)

    End Sub
    Private Sub PlaceControls()

        Dim lFormTop As Long
        Dim lFormLeft As Long
        Dim lFormWidth As Long
        Dim lFormHeight As Long

        Dim oFormDisplay As New MUGPDADisplayForm.clsMUGPDADisplayForm
        Call oFormDisplay.GetWorkingDimensions(Me, lFormTop, lFormLeft, lFormHeight, lFormWidth, Me.InputPanel1)

        ' Layout is built bottom up: OK sits 8 above the bottom of the working area, the labels
        ' sit 3 above OK, and the picture boxes fill the space from the top down to 5 above the
        ' labels. With a working width of 249, OK is 240 wide, each label is 240/2 - 10 = 110
        ' wide, and lblImage starts 115 to the right of lblCompare.
        Me.btnOK.Top = lFormTop + lFormHeight - (Me.btnOK.Height + 8)
        Me.btnOK.Left = lFormLeft + 3
        Me.btnOK.Width = lFormWidth - 9

        Me.lblCompare.Top = Me.btnOK.Top - Me.lblCompare.Height - 3
        Me.lblCompare.Left = Me.btnOK.Left
        Me.lblCompare.Width = (Me.btnOK.Width / 2) - 10

        Me.lblImage.Top = Me.lblCompare.Top
        Me.lblImage.Left = Me.lblCompare.Left + Me.lblCompare.Width + 5
        Me.lblImage.Width = Me.lblCompare.Width

        Me.pbCompare.Top = lFormTop + 3
        Me.pbCompare.Height = Me.lblCompare.Top - Me.pbCompare.Top - 5
        Me.pbCompare.Left = Me.lblCompare.Left
        Me.pbCompare.Width = Me.lblCompare.Width

        Me.pbImage.Top = Me.pbCompare.Top
        Me.pbImage.Height = Me.pbCompare.Height
        Me.pbImage.Left = Me.lblImage.Left
        Me.pbImage.Width = Me.lblImage.Width

        ' The image area spans from the left edge of pbCompare to the right edge of pbImage;
        ' DisplayImages later shrinks the boxes and re-places them inside this area.
        m_lImagesTop = Me.pbCompare.Top
        m_lImagesLeft = Me.pbCompare.Left
        m_lImagesWidth = Me.pbImage.Left + Me.pbImage.Width - Me.pbCompare.Left
        m_lImagesHeight = Me.pbCompare.Height

        Application.DoEvents()
    End Sub

    Private Function DisplayImages() As Integer
        DisplayImages = 1

        On Error GoTo ErrorHandler

        Dim oStream As IO.Stream
        Dim oCompareBitmap As Bitmap = Nothing
        Dim oBitmap As Bitmap = Nothing
        Dim lContainerHeight As Long
        Dim lContainerWidth As Long

        Dim dCompareScaleFactor As Double = 0
        Dim dScaleFactor As Double = 0
        Dim sStep As String = "begin"

        ' If either length is zero, no bitmap is built, both boxes stay empty and the function
        ' still returns 0.
        If m_lCompareImageLength > 0 And m_lImageLength > 0 Then

            ' sStep tracks progress so the error handler can report which step raised the error.
            sStep = "1"
            oStream = New System.IO.MemoryStream(m_oCompareImage)
            oCompareBitmap = New Bitmap(oStream)

            sStep = "2"
            oStream = New System.IO.MemoryStream(m_oImage)
            oBitmap = New Bitmap(oStream)

            ' Only pbCompare is measured; pbImage was given the same size by PlaceControls, so one
            ' container size serves both images.
            lContainerHeight = pbCompare.Height
            lContainerWidth = pbCompare.Width

            ' Fits the height first and switches to fitting the width if the scaled width
            ' overflows. For a 110 x 200 box and a 300 x 400 bitmap, 200/400 = 0.5 gives a width
            ' of 150 > 110, so the factor becomes 110/300 ≈ 0.367 and the height becomes about
            ' 147.
            sStep = "3"
            dCompareScaleFactor = lContainerHeight / oCompareBitmap.Height
            If oCompareBitmap.Width * dCompareScaleFactor > lContainerWidth Then
                sStep = "4"
                dCompareScaleFactor = lContainerWidth / oCompareBitmap.Width
                If oCompareBitmap.Height * dCompareScaleFactor > lContainerHeight Then
                    m_sLastError = "Error trying to scale the compare image."
                    Exit Function
                End If
            End If

            sStep = "5"
            dScaleFactor = lContainerHeight / oBitmap.Height
            If oBitmap.Width * dScaleFactor > lContainerWidth Then
                sStep = "6"
                dScaleFactor = lContainerWidth / oBitmap.Width
                If oBitmap.Height * dScaleFactor > lContainerHeight Then
                    m_sLastError = "Error trying to scale the image."
                    Exit Function
                End If
            End If

            '*** The image fingerprint
            sStep = "7"
            ' The box takes the scaled bitmap size and is centred vertically in the image area.
            ' With an area height of 200 and a box height of 147, Top is 26.5 below the area top;
            ' the compare box is left-aligned and pbImage is right-aligned.
            Me.pbCompare.Height = oCompareBitmap.Height * dCompareScaleFactor
            Me.pbCompare.Width = oCompareBitmap.Width * dCompareScaleFactor
            Me.pbCompare.Top = m_lImagesTop + (m_lImagesHeight - Me.pbCompare.Height) / 2
            Me.pbCompare.Left = m_lImagesLeft

            '*** The record fingerprint
            sStep = "8"
            Me.pbImage.Height = oBitmap.Height * dScaleFactor
            Me.pbImage.Width = oBitmap.Width * dScaleFactor
            Me.pbImage.Top = m_lImagesTop + (m_lImagesHeight - Me.pbImage.Height) / 2
            Me.pbImage.Left = (m_lImagesLeft + m_lImagesWidth) - Me.pbImage.Width

            sStep = "9a"
            ' StretchImage does not distort here, because each box already has its bitmap's aspect
            ' ratio.
            Me.pbCompare.SizeMode = PictureBoxSizeMode.StretchImage
            sStep = "9b"
            Me.pbCompare.Image = oCompareBitmap
            sStep = "9c"
            Me.pbCompare.Visible = True

            sStep = "10"
            Me.pbImage.SizeMode = PictureBoxSizeMode.StretchImage
            sStep = "11"
            Me.pbImage.Image = oBitmap
            sStep = "12"
            Me.pbImage.Visible = True

            sStep = "13"

        End If

        DisplayImages = 0

        Exit Function

' The function returns 1 from its initial value. The compare bitmap is disposed only if it was
' never handed to pbCompare; once assigned, it is released by the OK handler.
ErrorHandler:
        m_sLastError = "Error (DisplayImages - " & sStep & "): " & Err.Number & " - " & Err.Description
        If Not oCompareBitmap Is Nothing And Me.pbCompare.Image Is Nothing Then
            oCompareBitmap.Dispose()
        End If

    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Disposing each image and clearing the reference frees the bitmap memory and leaves no
        ' disposed image assigned to a box.
        If Not Me.pbImage.Image Is Nothing Then
            '*** Release the image from memory
            Me.pbImage.Image.Dispose()
            Me.pbImage.Image = Nothing
        End If

        If Not pbCompare.Image Is Nothing Then
            '*** Release the image from memory
            pbCompare.Image.Dispose()
            pbCompare.Image = Nothing
        End If

        Me.Close()

    End Sub

    Private Sub mnuOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOK.Click
        Call btnOK_Click(sender, e)
    End Sub
End Class
