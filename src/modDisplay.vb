' Builds Windows Forms input rows on a TabPage from clsPalmField layout definitions, then reads or
' writes the values the user enters. DisplayLayoutPrompt adds a Label carrying the field's prompt.
' DisplayLayoutInput adds a TextBox for the four text-like type codes, or a ComboBox filled by
' FillCodeList for SingleSelectList, and returns the new control through oControl.
' GetLayoutInputValue and SetLayoutInputValue find that control by field tag in a Hashtable, which
' they only read, and use the type code to decide whether it is a TextBox or a ComboBox. The type
' code passed to them must therefore match the one used when the control was created. Each
' function returns 0 on success, or 1 with a message in sError, and does not raise.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports MUGPDAClass
Imports MUGPDACommXML
Imports MugPdaDisplayForm
Imports MugPdaImportUI
Imports MugPdaImageUI
Imports MUGPDADisplayStatus
Imports MUGPDAFingerVerifyResponse
Imports MUGPDAIFImportUI



Module modDisplay

	''' <summary>
	''' Adds a single Label sized and placed by the caller; the caller places the matching input
	''' control with DisplayLayoutInput.
	''' </summary>
	Function DisplayLayoutPrompt(ByRef oPalmField As clsPalmField, ByRef oTabPage As TabPage, ByVal oLocation As Point, ByVal oSize As Size, ByRef sError As String) As Integer
		
		On Error GoTo ProcError

        ' The result starts at 1, so leaving through ProcError reports failure; only the final
        ' assignment reports success.
        DisplayLayoutPrompt = 1
        Dim oLabel As New Label

        oLabel.Location = oLocation
        oLabel.Size = oSize
        oLabel.Text = oPalmField.Prompt

        oTabPage.Controls.Add(oLabel)

        DisplayLayoutPrompt = 0
		Exit Function
		
ProcError: 
		sError = "modDisplay.DisplayLayoutPrompt: " & Err.Number & " - " & Err.Description
		Exit Function
		
	End Function
	
	Function DisplayLayoutInput(ByRef oPalmField As clsPalmField, ByRef oTabPage As TabPage, ByVal oLocation As Point, ByVal oSize As Size, ByRef oControl As Control, ByRef sError As String) As Integer
		
		On Error GoTo ProcError
		
		Dim iReturn As Integer
		Dim oTextBox As TextBox
		Dim oComboBox As ComboBox
		
		' Both early exits below, an unknown type code and a failed FillCodeList, leave the result
		' at 1 and leave oControl unassigned.
		DisplayLayoutInput = 1
		
		Select Case oPalmField.FieldTypeCode
			Case "Alphanumeric"
                oTextBox = New TextBox()
				oTextBox.Location = oLocation
				oTextBox.Size = oSize
				' MaxLen caps how much text the user can type; a MaxLength of 0 means no limit,
				' and a negative value raises an error that ends in ProcError.
				oTextBox.MaxLength = oPalmField.MaxLen
				oControl = oTextBox
                oTabPage.Controls.Add(oTextBox)
			Case "Numeric"
                oTextBox = New TextBox()
				oTextBox.Location = oLocation
				oTextBox.Size = oSize
				oTextBox.MaxLength = oPalmField.MaxLen
				oControl = oTextBox
                oTabPage.Controls.Add(oTextBox)
			Case "Date"
				oTextBox = New TextBox()
                oTextBox.Location = oLocation
				oTextBox.Size = oSize
				oTextBox.MaxLength = oPalmField.MaxLen
				oControl = oTextBox
                oTabPage.Controls.Add(oTextBox)
            Case "DateTime"
                oTextBox = New TextBox()
                oTextBox.Location = oLocation
                oTextBox.Size = oSize
                oTextBox.MaxLength = oPalmField.MaxLen
                oControl = oTextBox
                oTabPage.Controls.Add(oTextBox)
			Case "SingleSelectList"
				oComboBox = New ComboBox()
                oComboBox.Location = oLocation
				oComboBox.Size = oSize
				' The list is filled before the ComboBox joins the page, so a failed fill leaves
				' no half-built control on the TabPage; FillCodeList has already written sError.
				iReturn = FillCodeList(oComboBox, oPalmField.Codes, sError)
				If iReturn <> 0 Then
					Exit Function
				End If
				oControl = oComboBox
                oTabPage.Controls.Add(oComboBox)
			Case Else
				sError = "Unhandled FieldTypeCode for display of layout Field."
				Exit Function
		End Select
		
        DisplayLayoutInput = 0
		Exit Function
		
ProcError: 
		sError = "modDisplay.DisplayLayoutInput: " & Err.Number & " - " & Err.Description
		Exit Function
		
	End Function
	
	''' <summary>
	''' Replaces the ComboBox items with a blank clsCode followed by every clsCode in cCodes, in
	''' collection order.
	''' </summary>
	Function FillCodeList(ByRef oComboBox As ComboBox, ByRef cCodes As Collection, ByRef sError As String) As Integer
		
		On Error GoTo ProcError
		
		Dim lCount As Long
		Dim oCode As clsCode
		
        FillCodeList = 1

        ' Prepopulate ComboBox with clsCode objects from cCodes
        ' We do it this way so that we can make use of the easy binding (SelectedItem property)

        oComboBox.Items.Clear()

        ' Add the "blank" entry first
        oCode = New clsCode
        ' The blank entry at index 0 lets the user choose "no value"; because both C_ID and Code
        ' are empty, GetLayoutInputValue reads it back as "".
        oCode.C_ID = ""
        oCode.Code = ""
        oCode.Description = ""
        oComboBox.Items.Add(oCode)

        ' Add the current values
        For lCount = 1 To cCodes.Count
            ' Collection indexes start at 1, so the loop runs from 1 to Count. An empty cCodes
            ' leaves only the blank entry. With Option Strict Off the item is converted to clsCode
            ' at run time, and a non-clsCode item ends in ProcError.
            oCode = cCodes.Item(lCount)
            oComboBox.Items.Add(oCode)
        Next

		
        FillCodeList = 0
		Exit Function
		
ProcError: 
		sError = "modDisplay.FillCodeList: " & Err.Number & " - " & Err.Description
		Exit Function
		
	End Function

    Function GetLayoutInputValue(ByRef cControls As Hashtable, ByVal sFieldTag As String, ByVal sFieldTypeCode As String, ByRef sValue As String, ByRef sError As String) As Integer

        On Error GoTo ProcError

        Dim oTextBox As TextBox
        Dim oComboBox As ComboBox
        Dim oCode As clsCode

        GetLayoutInputValue = 1

        ' A Hashtable returns Nothing for a missing key rather than throwing, so this check
        ' reports unknown tags as a plain error.
        If cControls.Item(sFieldTag) Is Nothing Then
            sError = "FieldTag not found in Layout: " & sFieldTag
            Exit Function
        End If

        Select Case sFieldTypeCode
            Case "Alphanumeric"
                ' If the stored control is not a TextBox, this late-bound conversion fails and
                ' ProcError reports it.
                oTextBox = cControls.Item(sFieldTag)
                sValue = oTextBox.Text
            Case "Numeric"
                oTextBox = cControls.Item(sFieldTag)
                sValue = oTextBox.Text
            Case "Date"
                oTextBox = cControls.Item(sFieldTag)
                sValue = oTextBox.Text
            Case "DateTime"
                oTextBox = cControls.Item(sFieldTag)
                sValue = oTextBox.Text
            Case "SingleSelectList"
                oComboBox = cControls.Item(sFieldTag)
                ' SelectedItem is Nothing when no entry is selected (SelectedIndex -1), which
                ' gives "".
                oCode = oComboBox.SelectedItem
                If oCode Is Nothing Then
                    sValue = ""
                Else
                    ' C_ID is preferred and Code is the fallback; for example, an item with C_ID
                    ' "" and Code "A" yields "A", and the blank entry yields "".
                    sValue = oCode.C_ID
                    If sValue = "" Then
                        sValue = oCode.Code
                    End If
                End If
            Case Else
                sError = "Unhandled FieldTypeCode for getting value of layout Field: " & sFieldTypeCode
                Exit Function
        End Select

        GetLayoutInputValue = 0
        Exit Function

ProcError:
        sError = "modDisplay.GetLayoutInputValue: " & Err.Number & " - " & Err.Description
        Exit Function

    End Function

    Function SetLayoutInputValue(ByRef cControls As Hashtable, ByVal sFieldTag As String, ByVal sFieldTypeCode As String, ByRef sValue As String, ByRef sError As String) As Integer

        On Error GoTo ProcError

        Dim lCodes As Long
        Dim oTextBox As TextBox
        Dim oComboBox As ComboBox
        Dim oCode As clsCode

        SetLayoutInputValue = 1

        If cControls.Item(sFieldTag) Is Nothing Then
            sError = "FieldTag not found in Layout: " & sFieldTag
            Exit Function
        End If

        Select Case sFieldTypeCode
            Case "Alphanumeric"
                oTextBox = cControls.Item(sFieldTag)
                oTextBox.Text = sValue
            Case "Numeric"
                oTextBox = cControls.Item(sFieldTag)
                oTextBox.Text = sValue
            Case "Date"
                oTextBox = cControls.Item(sFieldTag)
                oTextBox.Text = sValue
            Case "DateTime"
                oTextBox = cControls.Item(sFieldTag)
                oTextBox.Text = sValue
            Case "SingleSelectList"
                oComboBox = cControls.Item(sFieldTag)

                ' Clearing the selection first means an sValue that matches no item leaves the
                ' list with nothing selected, not with the earlier choice.
                oComboBox.SelectedIndex = -1

                ' A linear scan from index 0 in which the first match wins; only C_ID is compared,
                ' and an sValue of "" selects the blank entry at index 0.
                For lCodes = 0 To oComboBox.Items.Count - 1
                    oCode = oComboBox.Items.Item(lCodes)
                    If oCode.C_ID = sValue Then
                        oComboBox.SelectedIndex = lCodes
                        Exit For
                    End If
                Next
            Case Else
                sError = "Unhandled FieldTypeCode for setting value of layout Field."
                Exit Function
        End Select

        SetLayoutInputValue = 0
        Exit Function

ProcError:
        sError = "modDisplay.SetLayoutInputValue: " & Err.Number & " - " & Err.Description
        Exit Function

    End Function
End Module
