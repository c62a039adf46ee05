' Stand-in for the suite's MUGPDADisplayStatus library: a small window of its own shows the message.
Namespace MUGPDADisplayStatus

    Public Class clsMUGPDADisplayStatus
        Private m_oForm As Form
        Private m_oLabel As Label

        Public Sub DisplayStatus(ByVal Title As String, ByVal Message As String)
            If m_oForm Is Nothing Then
                m_oForm = New Form With {.Size = New Size(220, 80), .TopMost = True, .ControlBox = False, _
                                         .StartPosition = FormStartPosition.CenterScreen}
                m_oLabel = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
                m_oForm.Controls.Add(m_oLabel)
            End If
            m_oForm.Text = Title
            m_oLabel.Text = Message
            m_oForm.Show()
            m_oForm.Refresh()
        End Sub

        Public Sub HideStatus()
            If m_oForm IsNot Nothing Then
                m_oForm.Close()
                m_oForm = Nothing
            End If
        End Sub
    End Class

End Namespace
