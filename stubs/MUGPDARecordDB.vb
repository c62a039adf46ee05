' Stand-in for the suite's record layer (MUGPDARecordDB): one record of a database, its values held in
' memory, stored in the same XML data file as the data service's (Records and RecordValues).
Namespace MUGPDARecordDB

    Public Class clsMUGPDARecordDB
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
        Public Property LastError As String = ""
        Public ReadOnly Property PreFillProc As String = ""
        Public ReadOnly Property PostFillProc As String = ""

        ' The database's fields in display order, and the record's values by tag (a coded field holds
        ' one value per code that is on).
        Private m_oFields As New List(Of DataRow)
        Private ReadOnly m_oValues As New Dictionary(Of String, List(Of String))

        Public Function Init() As Integer
            Try
                Dim oData As DataSet = LoadData(CommURL)
                Dim oDatabases As List(Of DataRow) = Pick(oData, "Databases", "D_ID", D_ID)
                If oDatabases.Count = 0 Then
                    LastError = "Unknown database: " & D_ID
                    Return 1
                End If
                _PreFillProc = ColumnValue(oDatabases(0), "PreFillProc")
                _PostFillProc = ColumnValue(oDatabases(0), "PostFillProc")
                m_oFields = PalmFieldsOf(oData, D_ID)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        ''' <summary>Loads R_ID's values: the tags as columns, their values as one row.</summary>
        Public Function Retrieve(ByRef Columns() As String, ByRef Data() As String, ByRef NumRows As Long) As Integer
            Try
                Dim oData As DataSet = LoadData(CommURL)
                If Pick(oData, "Records", "R_ID", R_ID).Count = 0 Then
                    LastError = "Unknown record: " & R_ID
                    Return 1
                End If
                m_oValues.Clear()
                For Each oRow As DataRow In Pick(oData, "RecordValues", "R_ID", R_ID)
                    SetFieldCodeOn(ColumnValue(oRow, "Tag"), ColumnValue(oRow, "Value"))
                Next
                Columns = m_oValues.Keys.Concat({""}).ToArray()
                Data = m_oValues.Values.Select(Function(v) v(0)).ToArray()
                NumRows = 1
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        Public Function GetFieldVal(ByVal Tag As String, ByRef Value As String) As Integer
            Value = If(GetNumCodesOn(Tag) > 0, m_oValues(Tag)(0), "")
            Return 0
        End Function

        Public Function SetFieldVal(ByVal Tag As String, ByVal Value As String) As Integer
            m_oValues(Tag) = New List(Of String) From {Value}
            Return 0
        End Function

        Public Function IsFieldCoded(ByVal Tag As String) As Boolean
            Return FieldValue(Tag, "CT_ID") <> ""
        End Function

        Public Function GetNumCodesOn(ByVal Tag As String) As Integer
            Return If(m_oValues.ContainsKey(Tag), m_oValues(Tag).Count, 0)
        End Function

        ''' <summary>The Index-th code that is on, counted from 1.</summary>
        Public Function GetCodeOn(ByVal Tag As String, ByVal Index As Integer) As String
            Return m_oValues(Tag)(Index - 1)
        End Function

        Public Function ClearCodes(ByVal Tag As String) As Integer
            m_oValues.Remove(Tag)
            Return 0
        End Function

        Public Function SetFieldCodeOn(ByVal Tag As String, ByVal Code As String) As Integer
            If Not m_oValues.ContainsKey(Tag) Then m_oValues(Tag) = New List(Of String)
            m_oValues(Tag).Add(Code)
            Return 0
        End Function

        Public Function GetCodeId(ByVal Tag As String, ByVal Code As String, ByRef C_ID As String) As Integer
            Return TranslateCode(Tag, "Code", Code, "C_ID", C_ID)
        End Function

        Public Function GetCodeById(ByVal Tag As String, ByVal C_ID As String, ByRef Code As String) As Integer
            Return TranslateCode(Tag, "C_ID", C_ID, "Code", Code)
        End Function

        ' Looks a value up in the Codes of the field's code table at Site.
        Private Function TranslateCode(ByVal Tag As String, ByVal sFromColumn As String, ByVal sFrom As String, _
                                       ByVal sToColumn As String, ByRef sTo As String) As Integer
            Try
                Dim oCodes As List(Of DataRow) = Pick(LoadData(CommURL), "Codes", "LocationCode", Site, _
                                                      "CT_ID", FieldValue(Tag, "CT_ID"), sFromColumn, sFrom)
                If oCodes.Count = 0 Then
                    sTo = ""
                    LastError = "Code not found for " & Tag & ": " & sFrom
                    Return 1
                End If
                sTo = ColumnValue(oCodes(0), sToColumn)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' A new record (empty R_ID) gets its IDs and a Records row; then the values in memory replace
        ''' the record's stored values.
        ''' </summary>
        Public Function InsertAndUpdate() As Integer
            Try
                Dim oData As DataSet = LoadData(CommURL)
                If R_ID = "" Then
                    R_ID = NewId()
                    If Top_R_ID = "" Then Top_R_ID = R_ID
                    AddRow(oData, "Records", "R_ID", R_ID, "D_ID", D_ID, "Top_R_ID", Top_R_ID, "Parent_R_ID", Parent_R_ID)
                End If
                For Each oRow As DataRow In Pick(oData, "RecordValues", "R_ID", R_ID)
                    oRow.Table.Rows.Remove(oRow)
                Next
                For Each oValue As KeyValuePair(Of String, List(Of String)) In m_oValues
                    For Each sValue As String In oValue.Value
                        AddRow(oData, "RecordValues", "R_ID", R_ID, "Tag", oValue.Key, "Value", sValue)
                    Next
                Next
                SaveData(oData, CommURL)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        Public Function PreFill() As Integer
            Return RunFill(PreFillProc)
        End Function

        Public Function PostFill() As Integer
            Return RunFill(PostFillProc)
        End Function

        ' The site's fill procedure: each Fills row of that procedure sets its Tag on the stored record.
        Private Function RunFill(ByVal sProc As String) As Integer
            Try
                Dim oData As DataSet = LoadData(CommURL)
                For Each oFill As DataRow In Pick(oData, "Fills", "Proc", sProc)
                    For Each oRow As DataRow In Pick(oData, "RecordValues", "R_ID", R_ID, "Tag", ColumnValue(oFill, "Tag"))
                        oRow.Table.Rows.Remove(oRow)
                    Next
                    AddRow(oData, "RecordValues", "R_ID", R_ID, "Tag", ColumnValue(oFill, "Tag"), "Value", ColumnValue(oFill, "Value"))
                Next
                SaveData(oData, CommURL)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return 1
            End Try
        End Function

        ''' <summary>The first required field, in display order, that has no value.</summary>
        Public Function CheckRequiredFields(ByRef Tag As String, ByRef NotMet As Integer) As Integer
            NotMet = 0
            For Each oField As DataRow In m_oFields
                Dim sTag As String = ColumnValue(oField, "Tag")
                Dim sValue As String = ""
                GetFieldVal(sTag, sValue)
                If ColumnValue(oField, "Required") = "1" And sValue = "" Then
                    Tag = sTag
                    NotMet = 1
                    Exit For
                End If
            Next
            Return 0
        End Function

        ''' <summary>Result 1 when every number and date field holds one or nothing; else 0 and why.</summary>
        Public Function CheckRec(ByRef Result As Integer, ByRef Text As String) As Integer
            Result = 1
            Text = ""
            For Each oField As DataRow In m_oFields
                Dim sValue As String = ""
                GetFieldVal(ColumnValue(oField, "Tag"), sValue)
                If sValue = "" Then Continue For
                Select Case ColumnValue(oField, "FieldTypeCode")
                    Case "Numeric"
                        If Not IsNumeric(sValue) Then Text = ColumnValue(oField, "Prompt") & " must be a number."
                    Case "Date", "DateTime"
                        If Not IsDate(sValue) Then Text = ColumnValue(oField, "Prompt") & " must be a date."
                End Select
                If Text <> "" Then
                    Result = 0
                    Exit For
                End If
            Next
            Return 0
        End Function

        ' A column of the PalmFields row with that tag, "" when there is none.
        Private Function FieldValue(ByVal Tag As String, ByVal sColumn As String) As String
            Dim oField As DataRow = m_oFields.Find(Function(r) ColumnValue(r, "Tag") = Tag)
            Return If(oField Is Nothing, "", ColumnValue(oField, sColumn))
        End Function

    End Class

End Namespace
