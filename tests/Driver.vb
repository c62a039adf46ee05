<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the screens as a person would: clsBrinoFen.Display runs on the test's thread, and a WinForms
''' timer on that thread takes the steps one by one, each step waiting until what it acts on is open.
''' Buttons and menus are pressed through BeginInvoke, so that a dialog they open runs its own loop.
''' </summary>
Module Driver

    Public Const SampleR_ID As String = "{5A1F3C2E-7B44-4D0A-9E61-2C8B7F0D4A93}"
    Public ReadOnly SampleFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleData")

    ''' <summary>A copy of the sample data file, for one test to change.</summary>
    Function CopySample() As String
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "brinofen-" & Guid.NewGuid().ToString("N") & ".xml")
        IO.File.Copy(IO.Path.Combine(SampleFolder, "Sample.xml"), sFile)
        Return sFile
    End Function

    Function SampleFile(ByVal sName As String) As String
        Return IO.Path.Combine(SampleFolder, sName)
    End Function

    ''' <summary>clsBrinoFen set as job 1 starts it: the sample record, opened by the user given.</summary>
    Function StoredRecord(ByVal sData As String, Optional ByVal sUserName As String = "demo") As clsBrinoFen
        Return New clsBrinoFen With {.CommURL = sData, .Site = "HQ", .UserName = sUserName, .D_ID = "1", .Top_D_ID = "1", _
                                     .R_ID = SampleR_ID, .Top_R_ID = SampleR_ID}
    End Function

    Sub Drive(ByVal oBrinoFen As clsBrinoFen, ByVal ParamArray oSteps() As Func(Of Boolean))
        Dim iStep As Integer = 0
        Dim oFailure As Exception = Nothing
        Dim dtDeadline As DateTime = DateTime.Now.AddSeconds(30)
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, _
            Sub()
                Try
                    If oFailure IsNot Nothing Then
                        For Each oForm As Form In OpenForms()
                            oForm.Close()
                        Next
                    ElseIf DateTime.Now > dtDeadline Then
                        Throw New TimeoutException("Step " & (iStep + 1) & " of " & oSteps.Length & " never came about; open: " & _
                            String.Join(", ", OpenForms().Select(Function(f) f.Text & If(f.GetType().Name = "MessageBoxForm", " (" & MessageText(f) & ")", ""))))
                    ElseIf iStep < oSteps.Length AndAlso oSteps(iStep)() Then
                        iStep += 1
                    End If
                Catch ex As Exception
                    oFailure = ex
                End Try
            End Sub
        Dim oOnError As Threading.ThreadExceptionEventHandler = Sub(sender, e) oFailure = e.Exception
        AddHandler Application.ThreadException, oOnError
        oTimer.Start()
        oBrinoFen.Display()
        oTimer.Dispose()
        RemoveHandler Application.ThreadException, oOnError
        If oFailure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(oFailure).Throw()
        Assert.Equal(oSteps.Length, iStep)
    End Sub

    Function OpenForms() As List(Of Form)
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
    End Function

    ''' <summary>The capture screen once it is built and nothing (status, dialog) is open above it.</summary>
    Function Capture() As frmCapture
        Dim oForms As List(Of Form) = OpenForms()
        Dim oCapture As frmCapture = oForms.OfType(Of frmCapture)().FirstOrDefault()
        If oCapture Is Nothing OrElse oForms.Count > 1 OrElse Tabs(oCapture).TabPages.Count = 0 Then Return Nothing
        Return oCapture
    End Function

    Function Ready() As Boolean
        Return Capture() IsNot Nothing
    End Function

    ''' <summary>A step that runs checks on the built capture screen.</summary>
    Function Check(ByVal oCheck As Action(Of frmCapture)) As Func(Of Boolean)
        Return Function()
                   Dim oCapture As frmCapture = Capture()
                   If oCapture IsNot Nothing Then oCheck(oCapture)
                   Return oCapture IsNot Nothing
               End Function
    End Function

    Function Press(ByVal sButton As String) As Func(Of Boolean)
        Return Check(Sub(f) Click(Find(Of Button)(f, sButton)))
    End Function

    ''' <summary>A step that picks a menu item of the capture screen (sItem Nothing: the top item itself).</summary>
    Function Menu(ByVal sMenu As String, Optional ByVal sItem As String = Nothing) As Func(Of Boolean)
        Return Check(Sub(f)
                         Dim oItem As MenuItem = MenuItem(f, sMenu, sItem)
                         f.BeginInvoke(New MethodInvoker(AddressOf oItem.PerformClick))
                     End Sub)
    End Function

    Function MenuItem(ByVal oForm As Form, ByVal sMenu As String, Optional ByVal sItem As String = Nothing) As MenuItem
        Dim oItem As MenuItem = oForm.Menu.MenuItems.Cast(Of MenuItem)().First(Function(m) m.Text = sMenu)
        Return If(sItem Is Nothing, oItem, oItem.MenuItems.Cast(Of MenuItem)().First(Function(m) m.Text = sItem))
    End Function

    ''' <summary>A step that waits for a dialog of that title above the capture screen and acts on it.</summary>
    Function OnDialog(ByVal sTitle As String, ByVal oAct As Action(Of Form)) As Func(Of Boolean)
        Return Function()
                   Dim oDialog As Form = OpenForms().LastOrDefault(Function(f) f.Text = sTitle AndAlso Not TypeOf f Is frmCapture)
                   If oDialog IsNot Nothing Then oAct(oDialog)
                   Return oDialog IsNot Nothing
               End Function
    End Function

    ''' <summary>A step that checks a message box's text and presses one of its buttons.</summary>
    Function Answer(ByVal sTitle As String, ByVal sMessage As String, Optional ByVal sButton As String = "OK") As Func(Of Boolean)
        Return OnDialog(sTitle, Sub(f)
                                    Assert.Equal(sMessage, MessageText(f))
                                    Click(Find(Of Button)(f, sButton))
                                End Sub)
    End Function

    Function MessageText(ByVal oMessageBox As Form) As String
        Return oMessageBox.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oMessageBox)
    End Function

    ''' <summary>A step that picks a file in the file dialog (the stand-in camera and reader).</summary>
    Function PickFile(ByVal sFile As String) As Func(Of Boolean)
        Return OnDialog("Open", Sub(f)
                                    f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                                    Click(Find(Of Button)(f, "Open"))
                                End Sub)
    End Function

    ''' <summary>A step that types into an input box and presses OK.</summary>
    Function TypeIn(ByVal sTitle As String, ByVal sText As String) As Func(Of Boolean)
        Return OnDialog(sTitle, Sub(f)
                                    f.Controls.OfType(Of TextBox)().First().Text = sText
                                    Click(Find(Of Button)(f, "OK"))
                                End Sub)
    End Function

    Sub Click(ByVal oButton As Button)
        oButton.FindForm().BeginInvoke(New MethodInvoker(AddressOf oButton.PerformClick))
    End Sub

    ''' <summary>The control of that type and text, searched through the whole form.</summary>
    Function Find(Of T As Control)(ByVal oParent As Control, ByVal sText As String) As T
        Return All(oParent).OfType(Of T)().First(Function(c) c.Text = sText)
    End Function

    Function All(ByVal oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Function Tabs(ByVal oCapture As Form) As TabControl
        Return oCapture.Controls.OfType(Of TabControl)().First()
    End Function

    Function PageTitles(ByVal oCapture As Form) As String()
        Return Tabs(oCapture).TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray()
    End Function

    ''' <summary>The picture shown on a page of the capture screen.</summary>
    Function Picture(ByVal oCapture As Form, ByVal sPage As String) As Image
        Return Tabs(oCapture).TabPages.Cast(Of TabPage)().Single(Function(p) p.Text = sPage).Controls.OfType(Of PictureBox)().Single().Image
    End Function

    ''' <summary>The input of a field: the only control of a page titled by its prompt, or the one after its prompt.</summary>
    Function Input(ByVal oCapture As Form, ByVal sPrompt As String) As Control
        For Each oPage As TabPage In Tabs(oCapture).TabPages
            If oPage.Text = sPrompt Then Return oPage.Controls(0)
            For iIndex As Integer = 0 To oPage.Controls.Count - 2
                If TypeOf oPage.Controls(iIndex) Is Label AndAlso oPage.Controls(iIndex).Text = sPrompt Then Return oPage.Controls(iIndex + 1)
            Next
        Next
        Throw New KeyNotFoundException("No field " & sPrompt)
    End Function

    Function HitLabel(ByVal oCapture As Form) As Label
        Return oCapture.Controls.OfType(Of Label)().First()
    End Function

    ''' <summary>The rows of a table of the data file.</summary>
    Function Rows(ByVal sData As String, ByVal sTable As String) As List(Of DataRow)
        Dim oData As New DataSet()
        oData.ReadXml(sData)
        If Not oData.Tables.Contains(sTable) Then Return New List(Of DataRow)
        Return oData.Tables(sTable).Rows.Cast(Of DataRow)().ToList()
    End Function

End Module
