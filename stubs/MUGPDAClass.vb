' Stand-in for the suite's MUGPDAClass library: the plain data classes that src/ fills and reads.
Namespace MUGPDAClass

    Public Class clsPalmField
        Public Property PF_ID As String = ""
        Public Property F_ID As String = ""
        Public Property D_ID As String = ""
        Public Property FieldTypeCode As String = ""
        Public Property Prompt As String = ""
        Public Property Disabled As Integer
        Public Property DisplayOrder As String = ""
        Public Property Tag As String = ""
        Public Property CT_ID As String = ""
        Public Property MaxLen As Integer
        Public Property Codes As New Collection
    End Class

    Public Class clsCode
        Public Property C_ID As String = ""
        Public Property Code As String = ""
        Public Property Description As String = ""
        Public Property Disabled As Integer

        ' The code list shows the description.
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Public Class clsField
        Public Property F_ID As String = ""
        Public Property Prompt As String = ""
        Public Property ObjectCategoryCode As String = ""
        Public Property ObjectCategory_F_ID As String = ""
        Public Property Tag As String = ""
        Public Property D_ID As String = ""
        Public Property ColumnName As String = ""

        ' The image field list shows the prompt.
        Public Overrides Function ToString() As String
            Return Prompt
        End Function
    End Class

    Public Class clsObject
        Public Property O_ID As String = ""
        Public Property Id As String = ""
        Public Property Identifier As String = ""
        Public Property Description As String = ""
        Public Property Narrative As String = ""
        Public Property ObjectTypeCode As String = ""
        Public Property ObjectStatusCode As String = ""
        Public Property ImportTypeCode As String = ""
        Public Property ImportMethodCode As String = ""
        Public Property CompressionCode As String = ""
        Public Property ObjectFormatCode As String = ""
        Public Property DisplayRotation As String = ""
        Public Property Latittude As String = ""
        Public Property Longitude As String = ""
        Public Property D_ID As String = ""
        Public Property F_ID As String = ""
        Public Property ObjectCategory_F_ID As String = ""
        Public Property ObjectCategoryCode As String = ""
        Public Property ObjectCategoryCode_ID As String = ""
        Public Property ObjectCategoryDesc As String = ""
        Public Property Prompt As String = ""
        Public Property R_ID As String = ""
        Public Property IsBlobRetrieved As Boolean
        Public Property Blob As Byte()
        Public Property IsFullBlobRetrieved As Boolean
        Public Property FullBlob As Byte()
    End Class

    Public Class clsDevice
        ' The hardware name is the machine's name here.
        Public Function GetHardware() As String
            Return Environment.MachineName
        End Function
    End Class

End Namespace
