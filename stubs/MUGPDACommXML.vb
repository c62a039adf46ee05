' Stand-in for the suite's XML data service client (MUGPDACommXML). The server's database is the XML
' data file that CommURL names (see modDataFile); each procedure src/ calls is answered from it.
Namespace MUGPDACommXML

    Public Class clsCommDBParam
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String

        Public Sub New(ByVal Name As String, ByVal Position As Integer, ByVal IsOutput As Boolean, ByVal Value As String, _
                       Optional ByVal Blob() As Byte = Nothing, Optional ByVal IsBlob As Boolean = False)
            Me.Name = Name
            Me.Value = Value
        End Sub
    End Class

    Public Class clsMUGPDACommXML
        Public Property CommURL As String = ""
        Public Property SQLServer As String = ""
        Public Property DSN As String = ""
        Public Property DBUserName As String = ""
        Public Property DBPassword As String = ""
        Public Property LastError As String = ""

        Private m_iReturnValue As Integer
        Private m_sColumns() As String = {""}
        Private m_sData() As String = {}
        Private m_lNumRows As Long
        Private m_oImages() As Object = {}

        Private Shared ReadOnly s_sObjectColumns() As String = {"O_ID", "Id", "Identifier", "Description", "Narrative", _
            "ObjectTypeCode", "ObjectStatusCode", "ImportTypeCode", "ImportMethodCode", "CompressionCode", "ObjectFormatCode", _
            "DisplayRotation", "Latittude", "Longitude", "D_ID", "F_ID", "ObjectCategory_F_ID", "ObjectCategoryCode", _
            "ObjectCategoryCode_ID", "ObjectCategoryDesc", "Prompt", "R_ID"}

        Public Function ReturnValue() As Integer
            Return m_iReturnValue
        End Function

        ''' <summary>The n column names, then one empty slot, so that UBound is n.</summary>
        Public Function Columns() As String()
            Return m_sColumns
        End Function

        ''' <summary>The rows one after another, n values each.</summary>
        Public Function Data() As String()
            Return m_sData
        End Function

        Public Function NumRows() As Long
            Return m_lNumRows
        End Function

        Public Function Images() As Object()
            Return m_oImages
        End Function

        Public Function ExecuteProcedure(ByVal Name As String, ByVal ReturnsRows As Boolean, _
                                         Optional ByVal ReturnValue As Boolean = False, _
                                         Optional ByVal ParamCount As Integer = 0, _
                                         Optional ByVal Params As Collection = Nothing) As Integer
            Try
                Dim oData As DataSet = LoadData(CommURL)
                SetResult(New List(Of DataRow))
                m_iReturnValue = 0
                Select Case Name
                    Case "PalmFieldsRetrieveByDB"
                        SetResult(PalmFieldsOf(oData, ParamValue(Params, "D_ID")), "PF_ID", "F_ID", "FieldTypeCode", "Prompt", "Disabled", "DisplayOrder", "Tag", "CT_ID", "MaxLen")
                    Case "PalmFingerFieldsRetrieve"
                        SetResult(Pick(oData, "FingerFields", "D_ID", ParamValue(Params, "D_ID")), _
                                  "ImageF_ID", "ImagePrompt", "ImageTag", "ImageD_ID")
                    Case "CodeRetrieveAllSorted"
                        Dim oRows As List(Of DataRow) = Pick(oData, "Codes", "LocationCode", ParamValue(Params, "LocationCode"), _
                                                             "CT_ID", ParamValue(Params, "CT_ID"))
                        oRows.Sort(Function(a, b) String.Compare(ColumnValue(a, "Description"), ColumnValue(b, "Description"), StringComparison.Ordinal))
                        SetResult(oRows, "C_ID", "Code", "Description", "Disabled")
                    Case "FieldsRetrieveForObj"
                        Dim sD_ID As String = ParamValue(Params, "D_ID")
                        Dim oRows As List(Of DataRow) = Pick(oData, "ObjectFields")
                        oRows.RemoveAll(Function(r) ColumnValue(r, "D_ID") <> sD_ID And ColumnValue(r, "Parent_D_ID") <> sD_ID)
                        SetResult(oRows, "F_ID", "Prompt", "ObjectCategoryCode", "ObjectCategory_F_ID", "Tag", "D_ID", "ColumnName", "Disabled")
                    Case "GroupActionsCheckUserEx"
                        If Pick(oData, "UserActions", "LocationCode", ParamValue(Params, "LocationCode"), _
                                "UserName", ParamValue(Params, "UserName"), _
                                "SecurityActionCode", ParamValue(Params, "SecurityActionCode"), _
                                "D_ID", ParamValue(Params, "D_ID")).Count = 0 Then
                            m_iReturnValue = 1
                        End If
                    Case "ObjectsRetrieveRecordViewsSR"
                        SetResult(Pick(oData, "Objects", "R_ID", ParamValue(Params, "R_ID")), s_sObjectColumns)
                    Case "LogInsert", "LogRecordInsert", "LogObjectInsert"
                        AddRow(oData, "Log", "LocationCode", ParamValue(Params, "LocationCode"), _
                               "UserName", ParamValue(Params, "UserName"), "ActivityCode", ParamValue(Params, "ActivityCode"), _
                               "R_ID", ParamValue(Params, "R_ID"), "O_ID", ParamValue(Params, "O_ID"), _
                               "LogTime", DateTime.Now.ToString("s"))
                        SaveData(oData, CommURL)
                    Case Else
                        LastError = "Unknown procedure: " & Name
                        Return 1
                End Select
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        Private Sub SetResult(ByVal oRows As List(Of DataRow), ByVal ParamArray sColumns() As String)
            Dim oValues As New List(Of String)
            For Each oRow As DataRow In oRows
                For Each sColumn As String In sColumns
                    oValues.Add(ColumnValue(oRow, sColumn))
                Next
            Next
            m_sColumns = sColumns.Concat({""}).ToArray()
            m_sData = oValues.ToArray()
            m_lNumRows = If(sColumns.Length = 0, 0, oRows.Count)
        End Sub

        ''' <summary>Fetches an object's bytes, unless they were retrieved already.</summary>
        Public Function RetrieveBlob(ByVal Site As String, ByVal UserName As String, ByVal O_ID As String, _
                                     ByRef Retrieved As Boolean, ByRef Blob() As Byte) As Integer
            If Retrieved Then Return 0
            Try
                Dim oRows As List(Of DataRow) = Pick(LoadData(CommURL), "Objects", "O_ID", O_ID)
                If oRows.Count = 0 Then
                    LastError = "Object not found: " & O_ID
                    Return 1
                End If
                Blob = DecodeBytes(ColumnValue(oRows(0), "Blob"))
                Retrieved = True
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        ''' <summary>The fingers enrolled for a record: Data() one finger a row, Images() their templates.</summary>
        Public Function RetrieveFingerprintTemplates(ByVal Matcher As String, ByVal Site As String, _
                                                     ByVal UserName As String, ByVal R_ID As String) As Integer
            Try
                Dim oRows As List(Of DataRow) = Pick(LoadData(CommURL), "Objects", "R_ID", R_ID)
                oRows.RemoveAll(Function(r) ColumnValue(r, "Finger") = "")
                SetResult(oRows, "Finger")
                m_oImages = oRows.Select(Function(r) CObj(DecodeBytes(ColumnValue(r, "Blob")))).ToArray()
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        Public Function VerifyFingerprint(ByVal Site As String, ByVal UserName As String, ByVal Top_D_ID As String, _
                                          ByVal Top_R_ID As String, ByVal Finger As String, ByVal FileType As String, _
                                          ByVal Image() As Byte, ByRef Verified As Integer) As Integer
            Try
                Dim oRows As List(Of DataRow) = Pick(LoadData(CommURL), "Objects", "R_ID", Top_R_ID, "Finger", Finger)
                If oRows.Count = 0 Then
                    LastError = "No template enrolled for finger " & Finger
                    Return 1
                End If
                Verified = If(MUGPDAFPMatcher.clsMUGPDAFPMatcher.Matches(DecodeBytes(ColumnValue(oRows(0), "Blob")), Image), 1, 0)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        ''' <summary>One hit of a fingerprint search: its field names, values and front image.</summary>
        Public Function FPSSearchFetchResult(ByVal SearchKey As String, ByVal Hit As Integer, ByRef Fields() As String, _
                                             ByRef Values() As String, ByRef Count As Integer, ByRef FrontImage() As Byte) As Integer
            Try
                Dim oRows As List(Of DataRow) = Pick(LoadData(CommURL), "SearchHits", "SearchKey", SearchKey, "Hit", CStr(Hit))
                If oRows.Count = 0 Then
                    LastError = "Search hit " & Hit & " not found for key " & SearchKey
                    Return 1
                End If
                Fields = Split(ColumnValue(oRows(0), "FieldNames"), "|")
                Values = Split(ColumnValue(oRows(0), "FieldValues"), "|")
                Count = Fields.Length
                FrontImage = DecodeBytes(ColumnValue(oRows(0), "FrontImage"))
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

    End Class

End Namespace
