' Stand-in helper for the data service's database: the XML file that CommURL names, read afresh by
' every call and written back at once after every change. Every value is text; bytes are Base64.
Friend Module modDataFile

    Function LoadData(ByVal sCommURL As String) As DataSet
        Dim oData As New DataSet("Data")
        oData.ReadXml(sCommURL)
        Return oData
    End Function

    Sub SaveData(ByVal oData As DataSet, ByVal sCommURL As String)
        oData.WriteXml(sCommURL)
    End Sub

    ''' <summary>
    ''' The rows of a table whose columns hold the given values (name, value, name, value ...),
    ''' compared in code; a table the file lacks gives no rows.
    ''' </summary>
    Function Pick(ByVal oData As DataSet, ByVal sTable As String, ByVal ParamArray sNameValues() As String) As List(Of DataRow)
        Dim oRows As New List(Of DataRow)
        If Not oData.Tables.Contains(sTable) Then Return oRows
        For Each oRow As DataRow In oData.Tables(sTable).Rows
            Dim bMatch As Boolean = True
            For iPair As Integer = 0 To sNameValues.Length - 1 Step 2
                bMatch = bMatch And ColumnValue(oRow, sNameValues(iPair)) = sNameValues(iPair + 1)
            Next
            If bMatch Then oRows.Add(oRow)
        Next
        Return oRows
    End Function

    ''' <summary>The PalmFields of a database, in display order (as a number).</summary>
    Function PalmFieldsOf(ByVal oData As DataSet, ByVal sD_ID As String) As List(Of DataRow)
        Dim oRows As List(Of DataRow) = Pick(oData, "PalmFields", "D_ID", sD_ID)
        oRows.Sort(Function(a, b) Val(ColumnValue(a, "DisplayOrder")).CompareTo(Val(ColumnValue(b, "DisplayOrder"))))
        Return oRows
    End Function

    ''' <summary>A new record or object id: "{GUID}" in upper case.</summary>
    Function NewId() As String
        Return "{" & Guid.NewGuid().ToString().ToUpper() & "}"
    End Function

    ''' <summary>A column's text, "" where the row has no value or its table no such column.</summary>
    Function ColumnValue(ByVal oRow As DataRow, ByVal sColumn As String) As String
        If Not oRow.Table.Columns.Contains(sColumn) OrElse oRow.IsNull(sColumn) Then Return ""
        Return CStr(oRow(sColumn))
    End Function

    ''' <summary>Adds a row (name, value, name, value ...), creating the table and columns it lacks.</summary>
    Sub AddRow(ByVal oData As DataSet, ByVal sTable As String, ByVal ParamArray sNameValues() As String)
        If Not oData.Tables.Contains(sTable) Then oData.Tables.Add(sTable)
        Dim oTable As DataTable = oData.Tables(sTable)
        Dim oRow As DataRow = oTable.NewRow()
        For iPair As Integer = 0 To sNameValues.Length - 1 Step 2
            If Not oTable.Columns.Contains(sNameValues(iPair)) Then oTable.Columns.Add(sNameValues(iPair), GetType(String))
            oRow(sNameValues(iPair)) = sNameValues(iPair + 1)
        Next
        oTable.Rows.Add(oRow)
    End Sub

    ''' <summary>The value of the parameter of that name; callers number positions differently.</summary>
    Function ParamValue(ByVal cParams As Collection, ByVal sName As String) As String
        For Each oParam As MUGPDACommXML.clsCommDBParam In cParams
            If oParam.Name = sName Then Return oParam.Value
        Next
        Return ""
    End Function

    Function DecodeBytes(ByVal sBase64 As String) As Byte()
        If sBase64 = "" Then Return Nothing
        Return Convert.FromBase64String(sBase64)
    End Function

End Module
