' A modal form shows one record as tab pages of prompts and inputs, plus image tabs, and lets the
' user save it to the server or to a local file and check fingerprints against it. Which of these
' apply depends on mode flags the caller sets before Display: local file, FingerLookup,
' FingerLookupEx hit browsing, EnrollApp, or the default server mode. Load arms a one-shot timer
' whose tick runs DisplayInit, which loads field definitions, rights, the record and its image
' list in that order, then builds the controls, fills their values, adds image tabs and sets the
' buttons. Most server calls share m_oMUGPDACommXML, whose connection settings are reassigned
' before each call and whose Columns, Data and NumRows are read straight after it. Most helpers
' return 0 on success or 1 with the reason in m_sLastError, which the event handlers show in a
' message box.
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class frmCapture

#Region " Constructor "

    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

#Region " Members "

    ''' <summary>
    ''' Every local file (ldb\ records, images, templates, FingerImage.bmp) is placed relative to
    ''' the library's directory, and this path ends with a backslash.
    ''' </summary>
    Dim m_sPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\"

    ''' <summary>
    ''' The five connection settings are copied onto m_oMUGPDACommXML before its server calls, and
    ''' onto the record DB, image view and import dialog objects this form creates, so they must be
    ''' set before Display.
    ''' </summary>
    Dim m_sCommURL As String
    Dim m_sSQLServer As String
    Dim m_sDSN As String
    Dim m_sDBUserName As String
    Dim m_sDBPassword As String

    ''' <summary>
    ''' Site is sent as the LocationCode parameter of the code, rights and image queries and is
    ''' passed to the blob and fingerprint calls; SI_ID is only handed on to the record DB and the
    ''' dialogs.
    ''' </summary>
    Dim m_sSite As String
    Dim m_sSI_ID As String

    ''' <summary>
    ''' The user name goes into the rights checks, image queries, blob retrieval and verification;
    ''' the password is only handed on to the record DB and the dialogs.
    ''' </summary>
    Dim m_sUserName As String
    Dim m_sPassword As String

    ''' <summary>
    ''' D_ID keys the palm field, fingerprint field, image field and rights queries. Top_D_ID,
    ''' paired with Top_R_ID, is what DoFingerVerify sends for server verification.
    ''' </summary>
    Dim m_sTop_D_ID As String
    Dim m_sParent_D_ID As String
    Dim m_sD_ID As String

    ''' <summary>
    ''' These start empty. An empty R_ID when DisplayInit runs in server mode makes
    ''' GetRecordForDisplay insert a new record, and both it and SaveRecord write the assigned R_ID
    ''' and Top_R_ID back here. In local mode R_ID names the ldb file.
    ''' </summary>
    Dim m_sTop_R_ID As String = ""
    Dim m_sParent_R_ID As String = ""
    Dim m_sR_ID As String = ""

    ''' <summary>
    ''' One instance serves every query in the form. Its Columns, Data and NumRows describe only the
    ''' latest call, so each method copies them out straight after its own ExecuteProcedure.
    ''' </summary>
    Dim m_oMUGPDACommXML As New MUGPDACommXML.clsMUGPDACommXML

    ''' <summary>
    ''' Created only by InitRecordDB, which DisplayInit calls only when none of local,
    ''' FingerLookupEx or EnrollApp is set; the value reads and saves in server mode all go through
    ''' it.
    ''' </summary>
    Dim m_oRecordDB As MUGPDARecordDB.clsMUGPDARecordDB
    ''' <summary>
    ''' Parallel arrays filled by GetDataFromLocalDataFile: entry 0 comes from the R_ID line, and
    ''' each later entry holds a field line's tag and its value, matched by tag in GetValueForField.
    ''' </summary>
    Dim m_sLocalColumns() As String
    Dim m_sLocalData() As String

    ''' <summary>
    ''' Passed as the first argument of RetrieveFingerprintTemplates when templates are written to
    ''' the local file.
    ''' </summary>
    Dim m_sFPMatcher As String = ""

    ''' <summary>
    ''' Compared case-insensitively with "IMAGE" in DisplayInit. With m_iImageTabNumber it decides
    ''' whether the image tab is selected when a search hit is shown without the verify response;
    ''' RetrieveAndDisplayCurHit can set it back to "Image".
    ''' </summary>
    Dim m_sLocalDisplayFirstTab As String = "Image"

    ''' <summary>
    ''' tabLayout index of the front view tab, or -1 when there is none. DisplayFrontViewImage sets
    ''' it, and RetrieveAndDisplayCurHit resets it before each new hit so a stale index is never
    ''' selected.
    ''' </summary>
    Dim m_iImageTabNumber As Integer = -1

    ''' <summary>
    ''' True only when GetRecordForDisplay created the record. In EnableButtons it alone enables
    ''' Save and chooses DataCancelInsert over DataCancelUpdate as the right that governs Cancel.
    ''' </summary>
    Dim m_bInsert As Boolean = False

    ''' <summary>
    ''' When True the record comes from ldb\&lt;R_ID&gt;.ldb under m_sPath. Every field is then
    ''' shown as Alphanumeric, no rights are checked, and fingerprint verification uses the local
    ''' template files.
    ''' </summary>
    Dim m_bLocal As Boolean = False

    ''' <summary>
    ''' Its only effect here is in DisplayInit, where it joins the two lookup flags in deciding
    ''' whether the verify response or the image tab is shown.
    ''' </summary>
    Dim m_bFPSearchHit As Boolean = False

    ''' <summary>
    ''' In FingerLookup mode the rights and image field queries are skipped. FingerLookupEx goes
    ''' further: field names, values and the front image come from the arrays below instead of the
    ''' record DB.
    ''' </summary>
    Dim m_bFingerLookup As Boolean = False

    Dim m_oFrontViewBitmap As Bitmap = Nothing
    Dim m_oCompareBitmap As Bitmap = Nothing

    ''' <summary>
    ''' In Training mode RetrieveAndDisplayCurHit does not fetch; it waits and shows the same hit
    ''' again.
    ''' </summary>
    Dim m_bTraining As Boolean = False
    ''' <summary>
    ''' FingerLookupEx state. The count says how many of the field and value entries are used, and
    ''' the front image length counts as an image only above 1.
    ''' </summary>
    Dim m_bFingerLookupEx As Boolean = False
    Dim m_iFingerLookupExCount As Integer = 0
    Dim m_sFingerLookupExFields() As String
    Dim m_sFingerLookupExValues() As String
    Dim m_lFingerLookupExFrontImageLength As Long = 0
    Dim m_oFingerLookupExFrontImageByteArray() As Byte
    ''' <summary>
    ''' SearchKey identifies the server-side search for FPSSearchFetchResult. m_iCurHit is 1-based
    ''' and kept between 1 and m_iNumHits by the Next and Prev buttons.
    ''' </summary>
    Dim m_sSearchKey As String = String.Empty
    Dim m_iCurHit As Integer = 1
    Dim m_iNumHits As Integer = 0

    ''' <summary>
    ''' A length above 0 makes DisplayInit add a "Comp Image" tab built from the byte array.
    ''' </summary>
    Dim m_lCompareImageLength As Long = 0
    Dim m_oCompareImageByteArray() As Byte

    ''' <summary>
    ''' In EnrollApp mode the form edits caller-supplied values; Save writes them back into
    ''' FingerLookupExValues and closes the form.
    ''' </summary>
    Dim m_bEnrollApp As Boolean = False

    ''' <summary>
    ''' Read by the caller after Display returns. It becomes True only after a successful EnrollApp
    ''' save, and Cancel sets it False.
    ''' </summary>
    Dim m_bOK As Boolean = False

    ''' <summary>
    ''' Cleared once the verify response has been shown, so redisplays of later hits select the
    ''' image tab instead of showing it again.
    ''' </summary>
    Dim m_bShowVerifyResponse As Boolean = True

    ''' <summary>
    ''' Filled only by CheckUserRights, which runs in server mode with no lookup or enroll flag; in
    ''' all other modes they stay False, and EnableButtons decides by the mode flags instead.
    ''' </summary>
    Dim m_bDataCancelUpdateRights As Boolean = False
    Dim m_bDataCancelInsertRights As Boolean = False
    Dim m_bDataUpdateRights As Boolean = False
    Dim m_bObjectCreateRights As Boolean = False

    ''' <summary>
    ''' A 1-based VB Collection of clsPalmField whose order sets the order of the input controls.
    ''' Every loop in the form reads from it.
    ''' </summary>
    Dim m_cPalmFields As Collection = Nothing
    ''' <summary>
    ''' Maps each palm field Tag to its input control. RefreshDataScreenControls rebuilds it, and
    ''' the value refresh and save loops look controls up here by tag.
    ''' </summary>
    Dim m_cControls As Hashtable
    ''' <summary>
    ''' The image fields offered by the Add menu. EnableButtons reads its Count only in server mode,
    ''' the only mode in which RetrieveImageFields fills it.
    ''' </summary>
    Dim m_cImageFields As Collection = Nothing
    ''' <summary>
    ''' clsObject entries for the record's images. Every RetrieveImages call replaces the whole
    ''' collection, and CleanUp sets it to Nothing.
    ''' </summary>
    Dim m_cImages As Collection = Nothing

    ''' <summary>
    ''' True once one fingerprint image field is known, either preset by the caller or found by
    ''' RetrievePalmFields. The enroll and verify menus depend on it.
    ''' </summary>
    Dim m_bFingerprintCaptureFieldsDefined As Boolean
    Dim m_oFingerprintImageField As MUGPDAClass.clsPalmField = Nothing

    ''' <summary>
    ''' Its GetHardware result "MC75" selects wider row spacing in RefreshDataScreenControls.
    ''' </summary>
    Dim m_oDevice As New MUGPDAClass.clsDevice

    ''' <summary>
    ''' The input panel state when the form loaded, put back in frmCapture_Closing because
    ''' DisplayInit turns the panel on or off.
    ''' </summary>
    Dim m_bInputPanelEnabled As Boolean

    ''' <summary>
    ''' Shows and hides the progress messages; each DisplayStatus call in the form is paired with
    ''' HideStatus on its exit paths.
    ''' </summary>
    Dim m_oMUGPDADisplayStatus As New MUGPDADisplayStatus.clsMUGPDADisplayStatus
    Dim m_sLastError As String

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setters below only store values. Nothing is read from them until the timer tick runs
    ''' DisplayInit, so all must be set before Display.
    ''' </summary>
    Public Property CommURL() As String
        Get
            CommURL = m_sCommURL
        End Get
        Set(ByVal Value As String)
            m_sCommURL = Value
        End Set
    End Property

    Public Property SQLServer() As String
        Get
            SQLServer = m_sSQLServer
        End Get
        Set(ByVal Value As String)
            m_sSQLServer = Value
        End Set
    End Property

    Public Property DSN() As String
        Get
            DSN = m_sDSN
        End Get
        Set(ByVal Value As String)
            m_sDSN = Value
        End Set
    End Property

    Public Property DBUserName() As String
        Get
            DBUserName = m_sDBUserName
        End Get
        Set(ByVal Value As String)
            m_sDBUserName = Value
        End Set
    End Property

    Public Property DBPassword() As String
        Get
            DBPassword = m_sDBPassword
        End Get
        Set(ByVal Value As String)
            m_sDBPassword = Value
        End Set
    End Property


    Public Property Site() As String
        Get
            Site = m_sSite
        End Get
        Set(ByVal Value As String)
            m_sSite = Value
        End Set
    End Property

    Public Property SI_ID() As String
        Get
            SI_ID = m_sSI_ID
        End Get
        Set(ByVal Value As String)
            m_sSI_ID = Value
        End Set
    End Property


    Public Property UserName() As String
        Get
            UserName = m_sUserName
        End Get
        Set(ByVal Value As String)
            m_sUserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = m_sPassword
        End Get
        Set(ByVal Value As String)
            m_sPassword = Value
        End Set
    End Property


    Public Property Top_D_ID() As String
        Get
            Top_D_ID = m_sTop_D_ID
        End Get
        Set(ByVal Value As String)
            m_sTop_D_ID = Value
        End Set
    End Property

    Public Property Parent_D_ID() As String
        Get
            Parent_D_ID = m_sParent_D_ID
        End Get
        Set(ByVal Value As String)
            m_sParent_D_ID = Value
        End Set
    End Property

    Public Property D_ID() As String
        Get
            D_ID = m_sD_ID
        End Get
        Set(ByVal Value As String)
            m_sD_ID = Value
        End Set
    End Property


    Public Property Top_R_ID() As String
        Get
            Top_R_ID = m_sTop_R_ID
        End Get
        Set(ByVal Value As String)
            m_sTop_R_ID = Value
        End Set
    End Property

    Public Property Parent_R_ID() As String
        Get
            Parent_R_ID = m_sParent_R_ID
        End Get
        Set(ByVal Value As String)
            m_sParent_R_ID = Value
        End Set
    End Property

    Public Property R_ID() As String
        Get
            R_ID = m_sR_ID
        End Get
        Set(ByVal Value As String)
            m_sR_ID = Value
        End Set
    End Property


    ''' <summary>
    ''' When the caller supplies a non-empty collection, LoadPalmFields keeps it as is; Nothing or
    ''' an empty collection makes the form build its own.
    ''' </summary>
    Public Property PalmFields() As Collection
        Get
            PalmFields = m_cPalmFields
        End Get
        Set(ByVal Value As Collection)
            m_cPalmFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this True before Display skips the PalmFingerFieldsRetrieve query.
    ''' FingerprintImageField must then be set too, as the enroll and verify menus read its D_ID and
    ''' F_ID.
    ''' </summary>
    Public Property FingerprintCaptureFieldsDefined() As Boolean
        Get
            FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
        End Get
        Set(ByVal Value As Boolean)
            m_bFingerprintCaptureFieldsDefined = Value
        End Set
    End Property

    Public Property FingerprintImageField() As MUGPDAClass.clsPalmField
        Get
            FingerprintImageField = m_oFingerprintImageField
        End Get
        Set(ByVal Value As MUGPDAClass.clsPalmField)
            m_oFingerprintImageField = Value
        End Set
    End Property


    ''' <summary>
    ''' Selects the local-file mode described at m_bLocal; R_ID must then name an existing ldb file.
    ''' </summary>
    Public Property Local() As Boolean
        Get
            Local = m_bLocal
        End Get
        Set(ByVal Value As Boolean)
            m_bLocal = Value
        End Set
    End Property

    Public Property FPSearchHit() As Boolean
        Get
            FPSearchHit = m_bFPSearchHit
        End Get
        Set(ByVal Value As Boolean)
            m_bFPSearchHit = Value
        End Set
    End Property

    Public Property FingerLookup() As Boolean
        Get
            FingerLookup = m_bFingerLookup
        End Get
        Set(ByVal Value As Boolean)
            m_bFingerLookup = Value
        End Set
    End Property

    Public Property FingerLookupEx() As Boolean
        Get
            FingerLookupEx = m_bFingerLookupEx
        End Get
        Set(ByVal Value As Boolean)
            m_bFingerLookupEx = Value
        End Set
    End Property

    Public Property Training() As Boolean
        Get
            Training = m_bTraining
        End Get
        Set(ByVal Value As Boolean)
            m_bTraining = Value
        End Set
    End Property

    Public Property ShowVerifyResponse() As Boolean
        Get
            ShowVerifyResponse = m_bShowVerifyResponse
        End Get
        Set(ByVal Value As Boolean)
            m_bShowVerifyResponse = Value
        End Set
    End Property

    ''' <summary>
    ''' LoadPalmFields reads entries 0 to FingerLookupExCount - 1 of FingerLookupExFields, so the
    ''' count must not exceed that array's length. A count below 1 makes the load fail.
    ''' </summary>
    Public Property FingerLookupExCount() As Integer
        Get
            FingerLookupExCount = m_iFingerLookupExCount
        End Get
        Set(ByVal Value As Integer)
            m_iFingerLookupExCount = Value
        End Set
    End Property

    Public Property FingerLookupExFields() As String()
        Get
            FingerLookupExFields = m_sFingerLookupExFields
        End Get
        Set(ByVal Value As String())
            m_sFingerLookupExFields = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's array itself. SaveRecordForEnroll writes the edited values
    ''' into it by tag, and GetValueForField reads from it.
    ''' </summary>
    Public Property FingerLookupExValues() As String()
        Get
            FingerLookupExValues = m_sFingerLookupExValues
        End Get
        Set(ByVal Value As String())
            m_sFingerLookupExValues = Value
        End Set
    End Property

    ''' <summary>
    ''' Only a length above 1 makes RetrieveImages add a front view and DisplayCompareImage enable
    ''' the compare menu.
    ''' </summary>
    Public Property FingerLookupExFrontImageLength() As Long
        Get
            FingerLookupExFrontImageLength = m_lFingerLookupExFrontImageLength
        End Get
        Set(ByVal Value As Long)
            m_lFingerLookupExFrontImageLength = Value
        End Set
    End Property

    Public Property FingerLookupExFrontImageByteArray() As Byte()
        Get
            FingerLookupExFrontImageByteArray = m_oFingerLookupExFrontImageByteArray
        End Get
        Set(ByVal Value As Byte())
            m_oFingerLookupExFrontImageByteArray = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set together with CompareImageByteArray. Any value above 0 makes DisplayInit build
    ''' the compare tab from that array.
    ''' </summary>
    Public Property CompareImageLength() As Long
        Get
            CompareImageLength = m_lCompareImageLength
        End Get
        Set(ByVal Value As Long)
            m_lCompareImageLength = Value
        End Set
    End Property

    Public Property CompareImageByteArray() As Byte()
        Get
            CompareImageByteArray = m_oCompareImageByteArray
        End Get
        Set(ByVal Value As Byte())
            m_oCompareImageByteArray = Value
        End Set
    End Property

    Public Property EnrollApp() As Boolean
        Get
            EnrollApp = m_bEnrollApp
        End Get
        Set(ByVal Value As Boolean)
            m_bEnrollApp = Value
        End Set
    End Property

    ''' <summary>
    ''' False unless the EnrollApp save completed; Cancel and Escape set it False.
    ''' </summary>
    Public Property OK() As Boolean
        Get
            OK = m_bOK
        End Get
        Set(ByVal Value As Boolean)
            m_bOK = Value
        End Set
    End Property

    ''' <summary>
    ''' RetrieveAndDisplayCurHit sends this key with m_iCurHit to fetch one hit of a search.
    ''' </summary>
    Public Property SearchKey() As String
        Get
            Return m_sSearchKey
        End Get
        Set(ByVal Value As String)
            m_sSearchKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Shown in the "Hit n of m" label. Next stops at this number, and the arrows and label are
    ''' shown only in FingerLookupEx mode with a value above 0.
    ''' </summary>
    Public Property NumHits() As Integer
        Get
            Return m_iNumHits
        End Get
        Set(ByVal Value As Integer)
            m_iNumHits = Value
        End Set
    End Property
#End Region

#Region " Subs and Functions "

    ''' <summary>
    ''' ShowDialog blocks until the form closes, so the caller's result properties are ready when
    ''' Display returns.
    ''' </summary>
    Public Sub Display()

        ShowDialog()

    End Sub

    ''' <summary>
    ''' The work is left to Timer1 so that Load returns and the form is shown before the slow server
    ''' calls begin.
    ''' </summary>
    Private Sub frmCapture_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_bInputPanelEnabled = InputPanel1.Enabled

        ' A 10 ms interval makes the tick fire as soon as the message loop runs after the form
        ' appears.
        Timer1.Interval = 10
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Runs DisplayInit once and reports its failure.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabling first makes this a one-shot: a second tick would rebuild the whole form.
        Timer1.Enabled = False

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Initializing")

        Dim iRet As Integer
        iRet = DisplayInit()
        ' On failure only Cancel is enabled, since DisplayInit disabled all buttons first, and it
        ' is brought to the front so the user can always leave.
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
            btnCancel.Enabled = True
            btnCancel.BringToFront()
            Me.Refresh()
        End If

        m_oMUGPDADisplayStatus.HideStatus()

    End Sub

    ''' <summary>
    ''' Builds the whole screen and is also rerun for each search hit by RetrieveAndDisplayCurHit.
    ''' Each step depends on the one before: fields before controls, the record before values, and
    ''' the image list before image tabs.
    ''' </summary>
    Private Function DisplayInit() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' The buttons stay disabled until the final EnableButtons, so nothing can be clicked while
        ' state is half loaded.
        iRet = DisableButtons()
        If iRet <> 0 Then
            Return 1
        End If

        ' Server mode: rights, field definitions and the record come from the server, as far as
        ' the lookup and enroll flags allow.
        If m_bLocal = False Then

            If m_bFingerLookup = True Or m_bFingerLookupEx = True Then
                'If we are TOTALLY doing the fingerprint lookup
                'through another application, we will most probably
                'be training the fingerprint matcher.  If we are,
                'we want to hide the input panel...this is because
                '*most* of the time, we are were training with
                'datasets connected by an audio track.
                HideInputPanel()
            Else
                'If we are not training the fingerprint matcher
                'we want the input panel enabled
                DisplayInputPanel()
            End If

            'These have not been filled if we came here from the enroll application
            If m_bFingerLookup = False And _
               m_bFingerLookupEx = False And _
               m_bEnrollApp = False Then

                ' Rights and image fields are needed only by the full editing screen; the lookup
                ' and enroll callers supply their data.
                iRet = CheckUserRights(m_sUserName, m_sSite)
                If iRet <> 0 Then
                    Return 1
                End If

                iRet = RetrieveImageFields()
                If iRet <> 0 Then
                    Return 1
                End If

            End If

            ' Runs in every server mode. In FingerLookupEx mode it builds the fields from the
            ' caller's names instead of querying.
            iRet = RetrievePalmFields()
            If iRet <> 0 Then
                Return 1
            End If

            ' FingerLookupEx and EnrollApp have no record on the server to open, so the record DB
            ' is neither created nor read.
            If m_bFingerLookupEx = False And _
               m_bEnrollApp = False Then
                m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Initializing Record")

                iRet = InitRecordDB()
                If iRet <> 0 Then
                    Return 1
                End If

                ' Must follow InitRecordDB: it inserts or retrieves through m_oRecordDB and can
                ' change m_sR_ID, which RetrieveImages uses next.
                iRet = GetRecordForDisplay()
                If iRet <> 0 Then
                    Return 1
                End If
            End If

        ElseIf m_bLocal = True Then
            'Since we're using a local dataset there's no reason
            'to display the input panel...also, we only have
            'one set of PalmFields so there's no way to toggle
            HideInputPanel()

            ' Fills both the local arrays and the palm fields that describe the file's lines,
            ' which RefreshDataScreenControls then lays out.
            iRet = GetDataFromLocalDataFile(m_sPath & "ldb\" & m_sR_ID & ".ldb", m_sLocalColumns, m_sLocalData)
            If iRet <> 0 Then
                Return 1
            End If

        End If

        ' Runs in every mode, so m_cImages is never Nothing when DisplayFrontViewImage counts it.
        iRet = RetrieveImages()
        If iRet <> 0 Then
            Return 1
        End If

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Initializing Screen")

        'Even though we only want the input panel showing for EnrollApp instances,
        'we still want to call RefreshDataScreenValues because we want the code to
        'process the fingerprint capture fields...simply hide the input panel later.
        iRet = RefreshDataScreenControls()
        If iRet <> 0 Then
            Return 1
        End If

        ' EnrollApp skips the value refresh.
        If m_bEnrollApp = False Then
            iRet = RefreshDataScreenValues()
            If iRet <> 0 Then
                Return 1
            End If
        End If

        ' A failed image display is tried once more and then only reported. The screen still
        ' counts as built and the buttons are still enabled.
        iRet = DisplayFrontViewImage()
        If iRet <> 0 Then
            iRet = DisplayFrontViewImage()
            If iRet <> 0 Then
                MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
            End If
        End If

        ' The compare tab is added after the front view tab, so it always sits to its right.
        If m_lCompareImageLength > 0 Then
            iRet = DisplayCompareImage()
            If iRet <> 0 Then
                iRet = DisplayCompareImage()
                If iRet <> 0 Then
                    MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
                End If
            End If
        End If

        ' For a search hit the verify response is shown the first time. Later displays select the
        ' image tab instead, when there is one and m_sLocalDisplayFirstTab is "Image".
        If m_bFPSearchHit = True Or _
           m_bFingerLookup = True Or _
           m_bFingerLookupEx = True Then
            If m_bShowVerifyResponse = True Then

                Dim oVerifyResponse As New MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse
                oVerifyResponse.Display(MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse.FingerVerifyType.ftFPSearch, True, m_oFrontViewBitmap)

                ' Cleared so Next, Prev and Refresh on later hits do not show the response again.
                m_bShowVerifyResponse = False

            ElseIf UCase(m_sLocalDisplayFirstTab) = "IMAGE" And m_iImageTabNumber <> -1 Then

                ' m_iImageTabNumber was set by DisplayFrontViewImage during this same run.
                tabLayout.SelectedIndex = m_iImageTabNumber

            End If
        End If

        ' Sets enabled and visible states from the mode flags and rights loaded above.
        iRet = EnableButtons()
        If iRet <> 0 Then
            Return 1
        End If

        Return 0

' Any runtime error inside the steps above lands here, and the step's message replaces
' m_sLastError.
ErrorHandler:
        m_sLastError = "frmCapture.DisplayInit: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Turning the input panel on or off changes the usable height, so the controls are placed
    ''' again straight away.
    ''' </summary>
    Private Sub DisplayInputPanel()

        InputPanel1.Enabled = True
        PlaceControls()

    End Sub

    Private Sub HideInputPanel()

        InputPanel1.Enabled = False
        PlaceControls()

    End Sub

    ''' <summary>
    ''' Lays the buttons along the bottom of the working area that GetWorkingDimensions fills in,
    ''' and gives tabLayout the space above them.
    ''' </summary>
    Private Sub PlaceControls()

        Dim oMUGPDADisplayForm As New MUGPDADisplayForm.clsMUGPDADisplayForm
        Dim iAvailableHeight As Long
        Dim iAvailableWidth As Long
        Dim iTop As Long
        Dim iLeft As Long

        ' The four locals hold the working area's top, left, height and width; every position
        ' below is derived from them.
        oMUGPDADisplayForm.GetWorkingDimensions(Me, iTop, iLeft, iAvailableHeight, iAvailableWidth, InputPanel1)

        ' Bottom row, 8 px above the working area's bottom edge: with iTop 0, a height of 268 and
        ' a 20 px button, Cancel's Top is 268 - 28 = 240.
        btnCancel.Top = iTop + iAvailableHeight - (btnCancel.Height + 8)
        btnSave.Top = btnCancel.Top
        btnLocal.Top = btnCancel.Top

        btnPrev.Left = btnLocal.Left
        ' Prev and Next sit over the outer edges of Local and Save, centered vertically on them: a
        ' 20 px button and a 16 px arrow give an offset of 2.
        btnPrev.Top = CType(btnLocal.Top + (btnLocal.Height - btnPrev.Height) / 2, Integer)
        btnNext.Left = btnSave.Left + btnSave.Width - btnNext.Width
        btnNext.Top = CType(btnSave.Top + (btnSave.Height - btnNext.Height) / 2, Integer)
        lblNumHits.Top = CType(btnLocal.Top + (btnLocal.Height - lblNumHits.Height) / 2, Integer)

        ' The hit label fills the gap between the two arrows, with 8 px on each side.
        lblNumHits.Left = btnPrev.Left + btnPrev.Width + 8
        lblNumHits.Width = btnNext.Left - lblNumHits.Left - 8

        ' In EnrollApp mode Save widens leftward over Local's place and becomes the closing
        ' action. Cancel is brought to the front so that it stays uncovered.
        If m_bEnrollApp Then
            btnSave.Width = btnSave.Width + (btnSave.Left - btnLocal.Left)
            btnSave.Left = btnLocal.Left
            btnSave.Text = "Save/Close"

            btnCancel.BringToFront()
        End If

        ' tabLayout runs from the top of the working area to 8 px above the button row.
        tabLayout.Top = iTop
        tabLayout.Height = btnCancel.Top - tabLayout.Top - 8

        ' Lets the moved controls repaint before the slow work that follows.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Loads the palm fields if needed, then in server mode without lookup or enroll flags looks up
    ''' the single fingerprint image field. That field is what the enroll and verify menus need.
    ''' </summary>
    Private Function RetrievePalmFields() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' Both Nothing and an empty collection count as not loaded; a non-empty caller-supplied
        ' collection is kept.
        If m_cPalmFields Is Nothing Then
            iRet = LoadPalmFields()
            If iRet <> 0 Then
                Return 1
            End If
        ElseIf m_cPalmFields.Count = 0 Then
            iRet = LoadPalmFields()
            If iRet <> 0 Then
                Return 1
            End If
        End If

        ' In the lookup and enroll modes the fingerprint menus are always disabled, so the field
        ' is not looked up.
        If m_bFingerLookup = False And _
           m_bFingerLookupEx = False And _
           m_bEnrollApp = False Then

            ' A caller that preset FingerprintCaptureFieldsDefined to True avoids the query, and
            ' its FingerprintImageField is used as given.
            If m_bFingerprintCaptureFieldsDefined = False Then
                Dim cCommDBParams As New Collection
                Dim oCommDBParam As MUGPDACommXML.clsCommDBParam
                Dim sColumns() As String
                Dim sData() As String
                Dim iNumRows As Long
                Dim iColumnPosition As Integer

                oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 0, False, m_sD_ID)
                cCommDBParams.Add(oCommDBParam)

                With m_oMUGPDACommXML
                    .CommURL = m_sCommURL
                    .SQLServer = m_sSQLServer
                    .DSN = m_sDSN
                    .DBUserName = m_sDBUserName
                    .DBPassword = m_sDBPassword
                    iRet = .ExecuteProcedure("PalmFingerFieldsRetrieve", True, , 1, cCommDBParams)
                End With

                If iRet <> 0 Then
                    m_sLastError = m_oMUGPDACommXML.LastError()
                    Return 1
                End If

                ' Copied out at once, before any other call reuses the shared comm object.
                sColumns = m_oMUGPDACommXML.Columns()
                sData = m_oMUGPDACommXML.Data()
                iNumRows = m_oMUGPDACommXML.NumRows()

                ' Only exactly one row defines the field. Zero or several rows leave the flag
                ' False, which disables the enroll and verify menus.
                m_bFingerprintCaptureFieldsDefined = False

                If iNumRows = 1 Then

                    m_oFingerprintImageField = New MUGPDAClass.clsPalmField

                    ' With a single row the offset is 0, so FindIndex's result minus one is the
                    ' index into sData.
                    iColumnPosition = FindIndex(sColumns, "ImageF_ID") - 1
                    m_oFingerprintImageField.F_ID = sData(iColumnPosition)

                    iColumnPosition = FindIndex(sColumns, "ImagePrompt") - 1
                    m_oFingerprintImageField.Prompt = sData(iColumnPosition)

                    iColumnPosition = FindIndex(sColumns, "ImageTag") - 1
                    m_oFingerprintImageField.Tag = sData(iColumnPosition)

                    iColumnPosition = FindIndex(sColumns, "ImageD_ID") - 1
                    m_oFingerprintImageField.D_ID = sData(iColumnPosition)

                    m_bFingerprintCaptureFieldsDefined = True

                End If

            End If
        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RetrievePalmFields: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Builds m_cPalmFields only when it is Nothing or empty. In FingerLookupEx mode every field
    ''' is Alphanumeric, with prompt and tag both set to the field name from the search result.
    ''' Otherwise the fields come from the server for D_ID.
    ''' </summary>
    Private Function LoadPalmFields() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' Repeats the caller's check so the method keeps its guard when called on its own.
        If m_cPalmFields Is Nothing OrElse m_cPalmFields.Count = 0 Then

            If m_bFingerLookupEx = True Then
                ' FingerLookupEx mode builds fields from the caller's names only, so a count below
                ' 1 means nothing can be shown.
                If m_iFingerLookupExCount < 1 Then
                    m_sLastError = "There are no Palm Fields defined for this Database."
                    Return 1
                End If

                m_cPalmFields = New Collection

                Dim lCol As Long
                Dim oPalmField As MUGPDAClass.clsPalmField

                ' Entry 0 to Count - 1 of the names array; the count, not the array length, sets
                ' how many fields there are.
                For lCol = 0 To m_iFingerLookupExCount - 1

                    oPalmField = New MUGPDAClass.clsPalmField
                    With oPalmField
                        .FieldTypeCode = "Alphanumeric"
                        .Prompt = m_sFingerLookupExFields(lCol)
                        .Tag = m_sFingerLookupExFields(lCol)
                    End With
                    m_cPalmFields.Add(oPalmField)

                Next

            Else
                Dim cCommDBParams As New Collection
                Dim oCommDBParam As MUGPDACommXML.clsCommDBParam
                Dim sColumns() As String
                Dim sData() As String
                Dim iNumCols As Long
                Dim iNumRows As Long
                Dim lRow As Long
                Dim iPositionOffset As Long
                Dim iPF_ID As Integer
                Dim iF_ID As Integer
                Dim iFieldTypeCode As Integer
                Dim iPrompt As Integer
                Dim iDisabled As Integer
                Dim iDisplayOrder As Integer
                Dim iTag As Integer
                Dim iCT_ID As Integer
                Dim iMaxLen As Integer
                Dim oPalmField As MUGPDAClass.clsPalmField

                cCommDBParams = New Collection
                oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 0, False, m_sD_ID)
                cCommDBParams.Add(oCommDBParam)

                With m_oMUGPDACommXML
                    .CommURL = m_sCommURL
                    .SQLServer = m_sSQLServer
                    .DSN = m_sDSN
                    .DBUserName = m_sDBUserName
                    .DBPassword = m_sDBPassword
                    iRet = .ExecuteProcedure("PalmFieldsRetrieveByDB", True, , 1, cCommDBParams)
                End With
                If iRet <> 0 Then
                    m_sLastError = m_oMUGPDACommXML.LastError
                    Return 1
                End If

                ' A database with no palm fields cannot be shown, so zero rows is an error and not
                ' an empty screen.
                If m_oMUGPDACommXML.NumRows = 0 Then
                    m_sLastError = "There are no Palm Fields defined for this Database."
                    Return 1
                End If

                sColumns = m_oMUGPDACommXML.Columns()
                sData = m_oMUGPDACommXML.Data()

                iNumRows = m_oMUGPDACommXML.NumRows()
                ' The row stride used below is UBound(sColumns), not the column count.
                iNumCols = UBound(sColumns)

                ' Each index is FindIndex's result minus one, the position of that column within a
                ' row's slice of sData.
                iPF_ID = FindIndex(sColumns, "PF_ID") - 1
                iF_ID = FindIndex(sColumns, "F_ID") - 1
                iFieldTypeCode = FindIndex(sColumns, "FieldTypeCode") - 1
                iPrompt = FindIndex(sColumns, "Prompt") - 1
                iDisabled = FindIndex(sColumns, "Disabled") - 1
                iDisplayOrder = FindIndex(sColumns, "DisplayOrder") - 1
                iTag = FindIndex(sColumns, "Tag") - 1
                iCT_ID = FindIndex(sColumns, "CT_ID") - 1
                iMaxLen = FindIndex(sColumns, "MaxLen") - 1

                m_cPalmFields = New Collection

                ' Each row's values start at lRow * UBound(sColumns): with UBound 9 and FindIndex
                ' 4 for Prompt, row 2's prompt is read from sData(2 * 9 + 3) = sData(21).
                For lRow = 0 To iNumRows - 1

                    iPositionOffset = lRow * iNumCols

                    oPalmField = New MUGPDAClass.clsPalmField
                    With oPalmField
                        .PF_ID = sData(iPositionOffset + iPF_ID)
                        .F_ID = sData(iPositionOffset + iF_ID)
                        .FieldTypeCode = sData(iPositionOffset + iFieldTypeCode)
                        .Prompt = sData(iPositionOffset + iPrompt)
                        .Disabled = sData(iPositionOffset + iDisabled)
                        .DisplayOrder = sData(iPositionOffset + iDisplayOrder)
                        .Tag = sData(iPositionOffset + iTag)
                        .CT_ID = sData(iPositionOffset + iCT_ID)
                        .MaxLen = sData(iPositionOffset + iMaxLen)
                    End With

                    ' Only fields whose Disabled value is 0 are kept, so disabled fields get no
                    ' control and are neither saved nor shown.
                    If oPalmField.Disabled = 0 Then
                        ' sColumns and sData were already copied, so the nested query on the
                        ' shared comm object does not disturb the rows still being read. A failed
                        ' code lookup fails the whole load.
                        If oPalmField.FieldTypeCode = "SingleSelectList" Then
                            'Fill collection with codes that can be selected from...
                            iRet = RetrieveFieldCodes(oPalmField.CT_ID, oPalmField.Codes)
                            If iRet <> 0 Then
                                Return 1
                            End If
                        End If
                        m_cPalmFields.Add(oPalmField)
                    End If
                Next
            End If
        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.LoadPalmFields: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Fills cCodes with the codes of code table sCT_ID for this site, keeping only those whose
    ''' Disabled value is 0.
    ''' </summary>
    Private Function RetrieveFieldCodes(ByVal sCT_ID As String, _
                                        ByRef cCodes As Collection) As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim cCommDBParams As Collection
        Dim oCommDBParam As MUGPDACommXML.clsCommDBParam
        Dim sColumns() As String
        Dim sData() As String
        Dim iNumCols As Long
        Dim iNumRows As Long
        Dim lRow As Long
        Dim iPositionOffset As Long
        Dim iC_ID As Integer
        Dim iCode As Integer
        Dim iDescription As Integer
        Dim iDisabled As Integer
        Dim oCode As MUGPDAClass.clsCode

        cCommDBParams = New Collection
        ' The parameters are the site's LocationCode and the code table id, in positions 0 and 1.
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 0, False, m_sSite)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("CT_ID", 1, False, sCT_ID)
        cCommDBParams.Add(oCommDBParam)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("CodeRetrieveAllSorted", True, , 2, cCommDBParams)
        End With
        If iRet <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError
            Return 1
        End If

        sColumns = m_oMUGPDACommXML.Columns()
        sData = m_oMUGPDACommXML.Data()

        iNumRows = m_oMUGPDACommXML.NumRows()
        iNumCols = UBound(sColumns)

        ' Same flat layout as the other queries: row r's values start at r * UBound(sColumns).
        iC_ID = FindIndex(sColumns, "C_ID") - 1
        iCode = FindIndex(sColumns, "Code") - 1
        iDescription = FindIndex(sColumns, "Description") - 1
        iDisabled = FindIndex(sColumns, "Disabled") - 1

        ' A fresh collection every time. Zero rows, or only disabled codes, leave an empty list,
        ' not Nothing.
        cCodes = New Collection

        For lRow = 0 To iNumRows - 1

            iPositionOffset = lRow * iNumCols

            oCode = New MUGPDAClass.clsCode
            With oCode
                .C_ID = sData(iPositionOffset + iC_ID)
                .Code = sData(iPositionOffset + iCode)
                .Description = sData(iPositionOffset + iDescription)
                .Disabled = sData(iPositionOffset + iDisabled)
            End With

            ' Because the caller passes the Codes property by reference, VB writes this new
            ' collection back into that property on return.
            If oCode.Disabled = 0 Then
                cCodes.Add(oCode)
            End If
        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RetrieveFieldCodes: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Loads the image fields for D_ID that the Add menu offers and that the image viewer receives;
    ''' DisplayInit calls it only in full server mode.
    ''' </summary>
    Private Function RetrieveImageFields() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim cCommDBParams As Collection
        Dim oCommDBParam As MUGPDACommXML.clsCommDBParam
        Dim sColumns() As String
        Dim sData() As String
        Dim iNumCols As Long
        Dim iNumRows As Long
        Dim lRow As Long
        Dim iPositionOffset As Long
        Dim iF_ID As Integer
        Dim iPrompt As Integer
        Dim iObjectCategoryCode As Integer
        Dim iObjectCategory_F_ID As Integer
        Dim iTag As Integer
        Dim iD_ID As Integer
        Dim iColumnName As Integer
        Dim iDisabled As Integer
        Dim oField As MUGPDAClass.clsField

        cCommDBParams = New Collection
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 0, False, m_sD_ID)
        cCommDBParams.Add(oCommDBParam)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("FieldsRetrieveForObj", True, , 1, cCommDBParams)
        End With
        If iRet <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError
            Return 1
        End If

        sColumns = m_oMUGPDACommXML.Columns()
        sData = m_oMUGPDACommXML.Data()

        iNumRows = m_oMUGPDACommXML.NumRows()
        iNumCols = UBound(sColumns)

        ' Column slots work as in LoadPalmFields: FindIndex minus one, added to the row offset.
        iF_ID = FindIndex(sColumns, "F_ID") - 1
        iPrompt = FindIndex(sColumns, "Prompt") - 1
        iObjectCategoryCode = FindIndex(sColumns, "ObjectCategoryCode") - 1
        iObjectCategory_F_ID = FindIndex(sColumns, "ObjectCategory_F_ID") - 1
        iTag = FindIndex(sColumns, "Tag") - 1
        iD_ID = FindIndex(sColumns, "D_ID") - 1
        iColumnName = FindIndex(sColumns, "ColumnName") - 1
        iDisabled = FindIndex(sColumns, "Disabled") - 1

        m_cImageFields = New Collection

        ' Row lRow starts at lRow * UBound(sColumns) in sData.
        For lRow = 0 To iNumRows - 1

            iPositionOffset = lRow * iNumCols

            ' The Disabled text is compared with 0 as a number, and only enabled fields are added.
            ' The Add menu stays disabled when none remain.
            If sData(iPositionOffset + iDisabled) = 0 Then
                oField = New MUGPDAClass.clsField
                With oField
                    .F_ID = sData(iPositionOffset + iF_ID)
                    .Prompt = sData(iPositionOffset + iPrompt)
                    .ObjectCategoryCode = sData(iPositionOffset + iObjectCategoryCode)
                    .ObjectCategory_F_ID = sData(iPositionOffset + iObjectCategory_F_ID)
                    .Tag = sData(iPositionOffset + iTag)
                    .D_ID = sData(iPositionOffset + iD_ID)
                    .ColumnName = sData(iPositionOffset + iColumnName)
                End With
                m_cImageFields.Add(oField)
            End If
        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RetrieveImageFields: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Creates a new record DB for this form and initialises it for the database level before the
    ''' record ids are given to it.
    ''' </summary>
    Private Function InitRecordDB() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' A new object each time, so a redisplay from RetrieveAndDisplayCurHit never reuses state
        ' from an earlier hit.
        m_oRecordDB = New MUGPDARecordDB.clsMUGPDARecordDB
        With m_oRecordDB
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            .Top_D_ID = m_sTop_D_ID
            .Parent_D_ID = m_sParent_D_ID
            .D_ID = m_sD_ID
            iRet = .Init()
        End With
        If iRet <> 0 Then
            m_sLastError = m_oRecordDB.LastError()
            Return 1
        End If

        ' The record ids are assigned only after Init succeeds. An empty R_ID here is what tells
        ' GetRecordForDisplay to insert.
        With m_oRecordDB
            .Top_R_ID = m_sTop_R_ID
            .Parent_R_ID = m_sParent_R_ID
            .R_ID = m_sR_ID
        End With

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.InitRecordDB: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Asks the server for four rights in turn: cancel update, cancel insert, update, and object
    ''' create. Each uses the same procedure with a different SecurityActionCode.
    ''' </summary>
    Private Function CheckUserRights(ByRef UserName As String, _
                                     ByRef Site As String) As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim cCommDBParams As New Collection
        Dim oCommDBParam As MUGPDACommXML.clsCommDBParam

        ' Parameters take positions 1 to 4 here; the same four names are rebuilt for each right.
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 1, False, m_sSite)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("UserName", 2, False, m_sUserName)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("SecurityActionCode", 3, False, "DataCancelUpdate")
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 4, False, m_sD_ID)
        cCommDBParams.Add(oCommDBParam)
        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("GroupActionsCheckUserEx", False, True, 4, cCommDBParams)
        End With

        ' A right counts as granted only when the call succeeds and the procedure's return value
        ' is 0. Any failure just denies that right.
        m_bDataCancelUpdateRights = True
        If iRet <> 0 Or m_oMUGPDACommXML.ReturnValue() <> 0 Then
            m_bDataCancelUpdateRights = False
        End If

        ' A new collection for each check, so no parameters carry over from the previous one.
        cCommDBParams = New Collection
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 1, False, m_sSite)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("UserName", 2, False, m_sUserName)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("SecurityActionCode", 3, False, "DataCancelInsert")
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 4, False, m_sD_ID)
        cCommDBParams.Add(oCommDBParam)
        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("GroupActionsCheckUserEx", False, True, 4, cCommDBParams)
        End With

        m_bDataCancelInsertRights = True
        If iRet <> 0 Or m_oMUGPDACommXML.ReturnValue() <> 0 Then
            m_bDataCancelInsertRights = False
        End If

        cCommDBParams = New Collection
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 1, False, m_sSite)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("UserName", 2, False, m_sUserName)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("SecurityActionCode", 3, False, "DataUpdate")
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 4, False, m_sD_ID)
        cCommDBParams.Add(oCommDBParam)
        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("GroupActionsCheckUserEx", False, True, 4, cCommDBParams)
        End With

        m_bDataUpdateRights = True
        If iRet <> 0 Or m_oMUGPDACommXML.ReturnValue() <> 0 Then
            m_bDataUpdateRights = False
        End If

        cCommDBParams = New Collection
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 1, False, m_sSite)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("UserName", 2, False, m_sUserName)
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("SecurityActionCode", 3, False, "ObjectCreate")
        cCommDBParams.Add(oCommDBParam)
        oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 4, False, m_sD_ID)
        cCommDBParams.Add(oCommDBParam)
        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            iRet = .ExecuteProcedure("GroupActionsCheckUserEx", False, True, 4, cCommDBParams)
        End With

        m_bObjectCreateRights = True
        If iRet <> 0 Or m_oMUGPDACommXML.ReturnValue() <> 0 Then
            m_bObjectCreateRights = False
        End If

        ' The method returns 0 even when every check failed: missing rights only disable buttons,
        ' they never stop the screen.
        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.CheckUserRights: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Opens an existing record by R_ID, or inserts a new one when R_ID is empty, and sets
    ''' m_bInsert to match.
    ''' </summary>
    Private Function GetRecordForDisplay() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim sColumns() As String
        Dim sData() As String
        Dim lNumRows As Long

        ' The record DB's R_ID was copied from m_sR_ID in InitRecordDB.
        If m_oRecordDB.R_ID <> "" Then

            m_bInsert = False

            'Indicates we were called from the results portion of 
            'a search screen, or it was a previously inserted record
            'or it was an imported record.
            'Retrieve and populate data
            iRet = m_oRecordDB.Retrieve(sColumns, sData, lNumRows)
            If iRet <> 0 Then
                m_sLastError = m_oRecordDB.LastError()
                Return 1
            End If

        Else
            'Indicates we are inserting a new record
            m_bInsert = True

            'New record, populate what is necessary and retrieve 
            'the record
            iRet = m_oRecordDB.InsertAndUpdate()
            If iRet <> 0 Then
                m_sLastError = m_oRecordDB.LastError()
                Return 1
            End If

            ' The ids assigned by the insert are copied back so that RetrieveImages, the dialogs
            ' and the local save all use the new record.
            m_sR_ID = m_oRecordDB.R_ID
            m_sTop_R_ID = m_oRecordDB.Top_R_ID

            'If this field is populated, then prefill is indicated
            'No other values are required
            If m_oRecordDB.PreFillProc <> "" Then

                ' The record is read again after PreFill so the displayed values include what
                ' PreFill filled; without a PreFillProc the new record is not retrieved.
                iRet = m_oRecordDB.PreFill()
                If iRet <> 0 Then
                    m_sLastError = m_oRecordDB.LastError()
                    Return 1
                End If

                iRet = m_oRecordDB.Retrieve(sColumns, sData, lNumRows)
                If iRet <> 0 Then
                    m_sLastError = m_oRecordDB.LastError()
                    Return 1
                End If

            End If

        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.GetRecordForDisplay: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Replaces m_cImages with the record's images for the current mode. In server mode only the
    ''' object rows are read, and the blobs are fetched later when needed.
    ''' </summary>
    Private Function RetrieveImages() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim cCommDBParams As Collection
        Dim oCommDBParam As MUGPDACommXML.clsCommDBParam
        Dim sColumns() As String
        Dim sData() As String
        Dim iNumCols As Long
        Dim iNumRows As Long
        Dim lRow As Long
        Dim iPositionOffset As Long
        Dim iCompressionCode As Integer
        Dim iDisplayRotation As Integer
        Dim iD_ID As Integer
        Dim iF_ID As Integer
        Dim iId As Integer
        Dim iImportMethodCode As Integer
        Dim iImportTypeCode As Integer
        Dim iIdentifier As Integer
        Dim iNarrative As Integer
        Dim iDescription As Integer
        Dim iO_ID As Integer
        Dim iObjectTypeCode As Integer
        Dim iObjectFormatCode As Integer
        Dim iObjectStatusCode As Integer
        Dim iLatittude As Integer
        Dim iLongitude As Integer
        Dim iObjectCategory_F_ID As Integer
        Dim iObjectCategoryCode As Integer
        Dim iObjectCategoryCode_ID As Integer
        Dim iObjectCategoryDesc As Integer
        Dim iPrompt As Integer
        Dim iR_ID As Integer
        Dim oObject As MUGPDAClass.clsObject

        ' EnrollApp has no stored images; an empty collection still lets DisplayFrontViewImage and
        ' CleanUp run.
        If m_bEnrollApp Then

            m_cImages = New Collection

            'Needed so the MC35's and MC75's, using the WaveID DLLs 
            'only, will have the ability to take a front view image 
            'automatically and have the Images tab added and populated.
            RetrieveImages = 0
            Exit Function

        ElseIf m_bFingerLookupEx Then

            ' The caller or the hit fetch supplied the bytes, so the object is marked as retrieved
            ' and no blob fetch is made for it.
            m_cImages = New Collection

            'If we are coming from a FingerLookupEx, then we already know
            'the front view image has been retrieved from the winnt server
            'and we already have the bytearray...no need to populate the oImage.

            If m_lFingerLookupExFrontImageLength > 1 Then
                oObject = New MUGPDAClass.clsObject
                With oObject
                    .ObjectCategoryCode = "FaceFront"
                    .ObjectCategoryDesc = "Front View"
                    .IsBlobRetrieved = True
                    .Blob = m_oFingerLookupExFrontImageByteArray
                End With
                m_cImages.Add(oObject)
            End If

        ElseIf m_bLocal Then

            ' Local mode looks only for ldb\<R_ID>.ldb.jpg, the file SaveImagesLocal writes for
            ' the front view.
            m_cImages = New Collection

            'If we are coming from a local file, we only want to display
            'the first image we come to.
            'If we don't find one...let it go...return to caller
            If System.IO.File.Exists(m_sPath & "ldb\" & m_sR_ID & ".ldb.jpg") = False Then
                RetrieveImages = 0
                Exit Function
            End If

            oObject = New MUGPDAClass.clsObject
            With oObject
                .ObjectCategoryCode = "FaceFront"
                .ObjectCategoryDesc = "Front View"
                .IsBlobRetrieved = True
                ' The whole file is read into a byte array sized from the stream length.
                Dim oImageFile As IO.Stream = IO.File.OpenRead(m_sPath & "ldb\" & m_sR_ID & ".ldb.jpg")
                ' ReDim to Length - 1 gives exactly Length bytes: a 2048-byte file gives Blob(0 To
                ' 2047).
                ReDim .Blob(oImageFile.Length() - 1)
                oImageFile.Read(.Blob, 0, oImageFile.Length)
                oImageFile.Close()
            End With

            m_cImages.Add(oObject)

            'Needed so the MC35's and MC75's, using the WaveID DLLs 
            'only, will have the ability to take a front view image 
            'automatically and have the Images tab added and populated.
            RetrieveImages = 0
            Exit Function

        Else

            ' Four parameters identify the site, user, database level and record whose image views
            ' are listed.
            cCommDBParams = New Collection
            oCommDBParam = New MUGPDACommXML.clsCommDBParam("LocationCode", 0, False, m_sSite)
            cCommDBParams.Add(oCommDBParam)
            oCommDBParam = New MUGPDACommXML.clsCommDBParam("UserName", 1, False, m_sUserName)
            cCommDBParams.Add(oCommDBParam)
            oCommDBParam = New MUGPDACommXML.clsCommDBParam("D_ID", 2, False, m_sD_ID)
            cCommDBParams.Add(oCommDBParam)
            oCommDBParam = New MUGPDACommXML.clsCommDBParam("R_ID", 3, False, m_sR_ID)
            cCommDBParams.Add(oCommDBParam)
            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                iRet = .ExecuteProcedure("ObjectsRetrieveRecordViewsSR", True, , 4, cCommDBParams)
            End With

            If iRet <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError
                Return 1
            End If

            sColumns = m_oMUGPDACommXML.Columns()
            sData = m_oMUGPDACommXML.Data()

            iNumRows = m_oMUGPDACommXML.NumRows()
            iNumCols = UBound(sColumns)

            iO_ID = FindIndex(sColumns, "O_ID") - 1
            iId = FindIndex(sColumns, "Id") - 1
            iIdentifier = FindIndex(sColumns, "Identifier") - 1
            iDescription = FindIndex(sColumns, "Description") - 1
            iNarrative = FindIndex(sColumns, "Narrative") - 1
            iObjectTypeCode = FindIndex(sColumns, "ObjectTypeCode") - 1
            iObjectStatusCode = FindIndex(sColumns, "ObjectStatusCode") - 1
            iImportTypeCode = FindIndex(sColumns, "ImportTypeCode") - 1
            iImportMethodCode = FindIndex(sColumns, "ImportMethodCode") - 1
            iCompressionCode = FindIndex(sColumns, "CompressionCode") - 1
            iObjectFormatCode = FindIndex(sColumns, "ObjectFormatCode") - 1
            iDisplayRotation = FindIndex(sColumns, "DisplayRotation") - 1
            iLatittude = FindIndex(sColumns, "Latittude") - 1
            iLongitude = FindIndex(sColumns, "Longitude") - 1
            iD_ID = FindIndex(sColumns, "D_ID") - 1
            iF_ID = FindIndex(sColumns, "F_ID") - 1
            iObjectCategory_F_ID = FindIndex(sColumns, "ObjectCategory_F_ID") - 1
            iObjectCategoryCode = FindIndex(sColumns, "ObjectCategoryCode") - 1
            iObjectCategoryCode_ID = FindIndex(sColumns, "ObjectCategoryCode_ID") - 1
            iObjectCategoryDesc = FindIndex(sColumns, "ObjectCategoryDesc") - 1
            iPrompt = FindIndex(sColumns, "Prompt") - 1
            iR_ID = FindIndex(sColumns, "R_ID") - 1

            m_cImages = New Collection

            ' One clsObject per row, with row lRow starting at lRow * UBound(sColumns) in sData.
            For lRow = 0 To iNumRows - 1

                iPositionOffset = lRow * iNumCols

                oObject = New MUGPDAClass.clsObject
                With oObject
                    .O_ID = sData(iPositionOffset + iO_ID)
                    .Id = sData(iPositionOffset + iId)
                    .Identifier = sData(iPositionOffset + iIdentifier)
                    .Description = sData(iPositionOffset + iDescription)
                    .Narrative = sData(iPositionOffset + iNarrative)
                    .ObjectTypeCode = sData(iPositionOffset + iObjectTypeCode)
                    .ObjectStatusCode = sData(iPositionOffset + iObjectStatusCode)
                    .ImportTypeCode = sData(iPositionOffset + iImportTypeCode)
                    .ImportMethodCode = sData(iPositionOffset + iImportMethodCode)
                    .CompressionCode = sData(iPositionOffset + iCompressionCode)
                    .ObjectFormatCode = sData(iPositionOffset + iObjectFormatCode)
                    .DisplayRotation = sData(iPositionOffset + iDisplayRotation)
                    .Latittude = sData(iPositionOffset + iLatittude)
                    .Longitude = sData(iPositionOffset + iLongitude)
                    .D_ID = sData(iPositionOffset + iD_ID)
                    .F_ID = sData(iPositionOffset + iF_ID)
                    .ObjectCategory_F_ID = sData(iPositionOffset + iObjectCategory_F_ID)
                    .ObjectCategoryCode = sData(iPositionOffset + iObjectCategoryCode)
                    .ObjectCategoryCode_ID = sData(iPositionOffset + iObjectCategoryCode_ID)
                    .ObjectCategoryDesc = sData(iPositionOffset + iObjectCategoryDesc)
                    .Prompt = sData(iPositionOffset + iPrompt)
                    .R_ID = sData(iPositionOffset + iR_ID)
                    ' Not retrieved yet: DisplayFrontViewImage and SaveImagesLocal fetch the blob
                    ' on first use.
                    .IsBlobRetrieved = False
                End With

                m_cImages.Add(oObject)

            Next

        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RetrieveImages: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Turns off the three buttons and four menu items so nothing can be started while work runs;
    ''' EnableButtons decides how they come back.
    ''' </summary>
    Private Function DisableButtons() As Integer

        On Error GoTo ErrorHandler

        btnLocal.Enabled = False
        btnSave.Enabled = False
        btnCancel.Enabled = False

        mnuImagesView.Enabled = False
        mnuImagesAdd.Enabled = False

        mnuFingerEnroll.Enabled = False
        mnuFingerVerify.Enabled = False

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.DisableButtons: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Sets each button and menu from the mode flags, the rights from CheckUserRights and what was
    ''' found while loading.
    ''' </summary>
    Private Function EnableButtons() As Integer

        On Error GoTo ErrorHandler

        ' Local is enabled here but shown only in full server mode.
        btnLocal.Enabled = True
        If m_bLocal Or _
           m_bFingerLookup Or _
           m_bFingerLookupEx Or _
           m_bEnrollApp Then
            btnLocal.Visible = False
        Else
            btnLocal.Visible = True
        End If

        ' A new record can always be saved, as can an EnrollApp edit; an existing record needs the
        ' DataUpdate right. Save is hidden in local and lookup modes.
        btnSave.Enabled = m_bInsert Or _
                          m_bDataUpdateRights Or _
                          m_bEnrollApp
        If m_bLocal Or _
           m_bFingerLookup Or _
           m_bFingerLookupEx Then
            btnSave.Visible = False
        Else
            btnSave.Visible = True
        End If

        ' On a new record Cancel needs the DataCancelInsert right; on an existing one the
        ' DataCancelUpdate right. Every other mode always allows Cancel.
        btnCancel.Enabled = (m_bInsert And m_bDataCancelInsertRights) Or _
                            (Not m_bInsert And m_bDataCancelUpdateRights) Or _
                            m_bLocal Or _
                            m_bFingerLookup Or _
                            m_bFingerLookupEx Or _
                            m_bEnrollApp

        If m_bLocal Or _
           m_bFingerLookup Or _
           m_bFingerLookupEx Or _
           m_bEnrollApp Then
            mnuImagesView.Enabled = False
        Else
            mnuImagesView.Enabled = True
        End If

        If m_bLocal Or _
           m_bFingerLookup Or _
           m_bFingerLookupEx Or _
           m_bEnrollApp Then
            mnuImagesAdd.Enabled = False
        Else
            ' Adding an image needs the ObjectCreate right and at least one image field.
            mnuImagesAdd.Enabled = m_bObjectCreateRights And _
                                   m_cImageFields.Count > 0
        End If

        If m_bFingerLookup Or _
           m_bFingerLookupEx Or _
           m_bEnrollApp Then
            mnuFingerEnroll.Enabled = False
        Else
            ' Enrolling needs the ObjectCreate right and the fingerprint field, and is never
            ' offered in local mode.
            mnuFingerEnroll.Enabled = m_bObjectCreateRights And _
                                      m_bFingerprintCaptureFieldsDefined And _
                                      Not m_bLocal
        End If

        If m_bFingerLookup Or _
           m_bFingerLookupEx Or _
           m_bEnrollApp Then
            mnuFingerVerify.Enabled = False
        Else
            ' Verify needs the fingerprint field in server mode, or only local mode, which checks
            ' against template files.
            mnuFingerVerify.Enabled = m_bFingerprintCaptureFieldsDefined Or _
                                      m_bLocal
        End If

        ' The arrows and the hit label appear only when browsing FingerLookupEx hits and there is
        ' at least one.
        btnPrev.Visible = m_bFingerLookupEx And m_iNumHits > 0
        btnNext.Visible = m_bFingerLookupEx And m_iNumHits > 0
        ' Built even when hidden, for example "Hit 2 of 7" with m_iCurHit 2 and m_iNumHits 7.
        lblNumHits.Text = "Hit " & m_iCurHit & " of " & m_iNumHits.ToString
        lblNumHits.Visible = m_bFingerLookupEx And m_iNumHits > 0

        ' Refresh fetches the current hit again, which only FingerLookupEx mode has.
        mnuRefreshData.Enabled = m_bFingerLookupEx

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.EnableButtons: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Clears the tabs and lays out one prompt and input per palm field across as many pages as
    ''' needed. Each field's value is read first only to choose its size.
    ''' </summary>
    Private Function RefreshDataScreenControls() As Integer

        On Error GoTo ErrorHandler

        Dim bMultilineField As Boolean
        Dim bLargeField As Boolean
        Dim bNewPage As Boolean
        Dim iRet As Integer
        Dim lTabIndex As Long
        Dim lTopStart As Long = 5
        Dim lControlMaxWidth As Long
        Dim lControlHeight As Long = 24
        Dim lPromptLeft As Long = 5
        Dim lInputTop As Long
        Dim lInputLeft As Long
        Dim oPalmField As MUGPDAClass.clsPalmField
        Dim oTabPage As TabPage
        Dim lControlIndex As Long

        Dim oNewControl As Control
        Dim sError As String
        Dim sControlType As String
        Dim sValue As String

        ' The old pages and control map are dropped first, so a rerun from a new hit starts from
        ' an empty layout.
        tabLayout.Controls.Clear()
        m_cControls = New Hashtable

        lTabIndex = 1

        oTabPage = New TabPage
        oTabPage.Text = "Data"
        tabLayout.Controls.Add(oTabPage)

        ' Two equal columns on the page: a 240 px wide page gives inputs 110 px wide, prompts at x
        ' 5 and inputs at x 5 + 110 + 5 = 120.
        lControlMaxWidth = CType(oTabPage.Width / 2 - 10, Integer)
        lInputLeft = lPromptLeft + lControlMaxWidth + 5
        ' The first row on each page starts lTopStart (5) px from the top.
        lInputTop = lTopStart

        ' Walks the VB Collection from index 1 to Count.
        For lControlIndex = 1 To m_cPalmFields.Count()

            oPalmField = m_cPalmFields.Item(lControlIndex)

            ' Local files carry display text only, so every field is shown as a plain text input.
            If m_bLocal Then
                oPalmField.FieldTypeCode = "Alphanumeric"
            End If

            ' The value is read to pick the layout; RefreshDataScreenValues sets what the controls
            ' show.
            iRet = GetValueForField(oPalmField, sControlType, sValue)
            If iRet <> 0 Then
                Return 1
            End If

            bMultilineField = False
            bLargeField = False

            ' Any CR or LF makes a multiline field. Otherwise more than 15 characters makes a
            ' large field; a 16-character value is large, a 15-character one is not.
            If InStr(sValue, vbCr) > 0 Or _
               InStr(sValue, vbLf) > 0 Then
                bMultilineField = True
            ElseIf sValue.Length > 15 Then
                bLargeField = True
            End If

            bNewPage = False

            ' A multiline field always starts its own page unless the current page is still empty
            ' at lTopStart. A large field needs two rows and a normal one a single row.
            If bMultilineField Then
                If lInputTop > lTopStart Then
                    bNewPage = True
                End If
            ElseIf bLargeField Then
                ' A large field needs 48 px: on a 200 px page a row starting at 150 gives 198,
                ' more than 195, so it moves to a new page.
                If lInputTop + (lControlHeight * 2) > (oTabPage.Height - 5) Then
                    bNewPage = True
                End If
            Else
                If lInputTop + lControlHeight > (oTabPage.Height - 5) Then
                    bNewPage = True
                End If
            End If

            If bNewPage Then
                lTabIndex = lTabIndex + 1
                oTabPage = New TabPage
                ' New pages are titled by number, "2", "3" and so on, since the first page is
                ' "Data".
                oTabPage.Text = lTabIndex.ToString
                If bMultilineField Then
                    ' A multiline field's page is titled with its prompt with the colons removed,
                    ' and the field gets no separate prompt label.
                    oTabPage.Text = Trim(Replace(oPalmField.Prompt, ":", ""))
                End If
                tabLayout.Controls.Add(oTabPage)

                lInputTop = lTopStart
            End If

            If bMultilineField = False Then
                ' The prompt fills the left column of the current row.
                iRet = DisplayLayoutPrompt(oPalmField, oTabPage, New Point(lPromptLeft, lInputTop), New Size(lControlMaxWidth, lControlHeight), sError)
                If iRet <> 0 Then
                    m_sLastError = sError
                    Return 1
                End If
            End If

            If bMultilineField Then
                ' The input spans both columns from x 5 and reaches 5 px above the page bottom, so
                ' the page holds only this field.
                iRet = DisplayLayoutInput(oPalmField, oTabPage, New Point(lPromptLeft, lInputTop), New Size(lInputLeft + lControlMaxWidth - lPromptLeft, oTabPage.Height - lInputTop - 5), oNewControl, sError)
                If iRet <> 0 Then
                    Return 1
                End If
                ' The input is expected to be a TextBox. Any other control raises an error, which
                ' the handler turns into a return of 1.
                With CType(oNewControl, TextBox)
                    .Multiline = True
                    .AcceptsReturn = True
                    .ScrollBars = ScrollBars.Vertical
                    .WordWrap = True
                End With
            ElseIf bLargeField Then

                ' A large field puts its prompt on one row and its full-width input on the next.
                lInputTop = lInputTop + lControlHeight + 5

                ' Full width: with the example sizes, 120 + 110 - 5 = 225 px, starting at x 5.
                iRet = DisplayLayoutInput(oPalmField, oTabPage, New Point(lPromptLeft, lInputTop), New Size(lInputLeft + lControlMaxWidth - lPromptLeft, lControlHeight), oNewControl, sError)
                If iRet <> 0 Then
                    Return 1
                End If
            Else
                iRet = DisplayLayoutInput(oPalmField, oTabPage, New Point(lInputLeft, lInputTop), New Size(lControlMaxWidth, lControlHeight), oNewControl, sError)
                If iRet <> 0 Then
                    Return 1
                End If
            End If
            ' The map is keyed by Tag. Hashtable.Add raises on a duplicate tag, so two fields with
            ' the same tag fail the whole layout.
            m_cControls.Add(oPalmField.Tag, oNewControl)

            If bMultilineField Then
                ' The next field on this page is pushed past the bottom, which forces a new page.
                lInputTop = oTabPage.Height
            Else
                ' Rows advance by 29 px, or by 44 px on MC75 hardware.
                If m_oDevice.GetHardware() = "MC75" Then
                    lInputTop = lInputTop + (lControlHeight + 20)
                Else
                    lInputTop = lInputTop + (lControlHeight + 5)
                End If
            End If

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RefreshDataScreenControls: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Reads each field's value again and puts it into its control by tag, using the type code that
    ''' GetValueForField reports.
    ''' </summary>
    Private Function RefreshDataScreenValues() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim lControlIndex As Long
        Dim oPalmField As MUGPDAClass.clsPalmField
        Dim sError As String
        Dim sFieldTypeCode As String
        Dim sValue As String

        For lControlIndex = 1 To m_cPalmFields.Count()

            oPalmField = m_cPalmFields.Item(lControlIndex)

            iRet = GetValueForField(oPalmField, sFieldTypeCode, sValue)
            If iRet <> 0 Then
                Return 1
            End If

            ' Line breaks are normalized to CRLF for the multiline text boxes.
            sValue = GetDisplayText(sValue)

            ' The control is found in m_cControls by the same tag it was stored under.
            iRet = SetLayoutInputValue(m_cControls, oPalmField.Tag, sFieldTypeCode, sValue, sError)
            If iRet <> 0 Then
                m_sLastError = sError
                Return 1
            End If

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.RefreshDataScreenValues: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Returns a field's display value and the type code to show it with, reading from the caller's
    ''' arrays, the local file arrays, or the record DB according to the mode.
    ''' </summary>
    Private Function GetValueForField(ByVal oPalmField As MUGPDAClass.clsPalmField, _
                                      ByRef sFieldTypeCode As String, _
                                      ByRef sValue As String) As Integer

        Dim sCodeId As String
        Dim lIndex As Integer

        On Error GoTo ErrorHandler

        ' Preset to failure, so any early exit that skips the explicit returns reports an error.
        GetValueForField = 1

        If m_bFingerLookupEx = True Or m_bEnrollApp Then


            ' The first entry whose name equals the field's tag supplies the value.
            For lIndex = LBound(m_sFingerLookupExFields) To UBound(m_sFingerLookupExFields)
                If oPalmField.Tag = m_sFingerLookupExFields(lIndex) Then
                    sValue = m_sFingerLookupExValues(lIndex)
                    Exit For
                End If
            Next

            ' EnrollApp leaves sFieldTypeCode as it was passed in; only FingerLookupEx forces
            ' Alphanumeric.
            If m_bFingerLookupEx Then
                sFieldTypeCode = "Alphanumeric"
            End If

        ElseIf m_bLocal = True Then

            'm_sLocalColumns will equal a DB field name and
            'NOT necessarily the tag for the bound prompt
            For lIndex = 0 To UBound(m_sLocalColumns)
                ' The first match wins, and values are taken as stored in the file.
                If oPalmField.Tag = m_sLocalColumns(lIndex) Then
                    sValue = m_sLocalData(lIndex)
                    Exit For
                End If
            Next

            sFieldTypeCode = "Alphanumeric"

        Else

            ' The four plain types all read the stored value by tag; only the single-select list
            ' needs a code lookup.
            Select Case oPalmField.FieldTypeCode
                Case "Alphanumeric"
                    m_oRecordDB.GetFieldVal(oPalmField.Tag, sValue)
                Case "Numeric"
                    m_oRecordDB.GetFieldVal(oPalmField.Tag, sValue)
                Case "Date" 'long date?  short date?
                    m_oRecordDB.GetFieldVal(oPalmField.Tag, sValue)
                Case "DateTime"
                    m_oRecordDB.GetFieldVal(oPalmField.Tag, sValue)
                Case "SingleSelectList"
                    sValue = ""
                    ' Only the first code set on the field is shown. With no code set the value
                    ' stays empty.
                    If m_oRecordDB.GetNumCodesOn(oPalmField.Tag) > 0 Then
                        sCodeId = m_oRecordDB.GetCodeOn(oPalmField.Tag, 1)
                        m_oRecordDB.GetCodeId(oPalmField.Tag, _
                                              sCodeId, _
                                              sValue)
                    End If
                ' An unknown field type fails the whole screen and names the type in the error.
                Case Else
                    m_sLastError = "Unhandled FieldTypeCode for refresh of data screen values: " & oPalmField.FieldTypeCode
                    Return 1
            End Select

            sFieldTypeCode = oPalmField.FieldTypeCode

        End If

        ' Nothing becomes "", so callers can use Length and Trim without checks.
        If String.IsNullOrEmpty(sValue) Then
            sValue = ""
        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.GetValueForField: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Reads one record from a local ldb file into parallel column and data arrays. It adds a palm
    ''' field for each field line to m_cPalmFields.
    ''' </summary>
    Private Function GetDataFromLocalDataFile(ByVal sFileName As String, _
                                              ByRef sColumns() As String, _
                                              ByRef sData() As String) As Integer

        On Error GoTo ErrorHandler

        Dim iLineCount As Long
        Dim bDone As Boolean
        Dim sLine As String
        Dim oPalmField As MUGPDAClass.clsPalmField

        If System.IO.File.Exists(sFileName) = False Then
            m_sLastError = "Local data file does not exist (" & sFileName & ")."
            Return 1
        End If

        ' Fields are appended to whatever PalmFields already holds; a new collection is made only
        ' when it is Nothing.
        If m_cPalmFields Is Nothing Then
            m_cPalmFields = New Collection
        End If

        iLineCount = 0

        ' The reader is closed on each exit path, including the error handler.
        Dim tr As IO.TextReader = New IO.StreamReader(sFileName)

        bDone = False
        While Not bDone

            sLine = tr.ReadLine()

            ' Reading stops at the "Z" line, at the end of a file cut short after its R_ID line, or
            ' at the first line starting with a DWPEXPORTIMAGE, DWPEXPORTPRINT or DWPEXPORTTEMPLATE
            ' tag. SaveLocalRecord writes all field lines before any of those, so only field lines
            ' reach the parsing below.
            If sLine = "Z" Then
                bDone = True
            ElseIf sLine Is Nothing And iLineCount > 0 Then
                bDone = True
            ElseIf Mid(sLine, 1, Len("DWPEXPORTIMAGE")) = "DWPEXPORTIMAGE" Then
                bDone = True
            ElseIf Mid(sLine, 1, Len("DWPEXPORTPRINT")) = "DWPEXPORTPRINT" Then
                bDone = True
            ElseIf Mid(sLine, 1, Len("DWPEXPORTTEMPLATE")) = "DWPEXPORTTEMPLATE" Then
                bDone = True
            Else
                'We really don't care what's in columns 1-128...
                '129-256 tag/db field name
                '257-384 FieldTypeCode
                '385-512 MaxLen
                '513     Data
                ReDim Preserve sColumns(iLineCount)
                ReDim Preserve sData(iLineCount)
                ' Fixed columns of 128 characters: Mid is 1-based, so characters 129 to 256 are
                ' the tag.
                sColumns(iLineCount) = Trim(Mid(sLine, 129, 128))
                If iLineCount = 0 Then
                    ' The first line must be the R_ID line that SaveInputValuesLocal writes first;
                    ' anything else means the file is not a record and reading stops.
                    If Trim(Mid(sLine, 1, 128)) <> "R_ID" Then
                        m_sLastError = "Expected R_ID first column - read " & Trim(Mid(sLine, 1, 128))
                        tr.Close()
                        Return 1
                    End If
                    ' The R_ID line is "R_ID" padded to 128 characters followed by the id, so the
                    ' id starts at character 129.
                    sData(iLineCount) = Trim(Mid(sLine, 129))
                Else
                    sData(iLineCount) = Trim(Mid(sLine, 513))
                End If

                If iLineCount <> 0 Then
                    oPalmField = New MUGPDAClass.clsPalmField
                    oPalmField.Prompt = Trim(Mid(sLine, 1, 128))
                    oPalmField.Tag = Trim(Mid(sLine, 129, 128))
                    oPalmField.FieldTypeCode = Trim(Mid(sLine, 257, 128))
                    oPalmField.MaxLen = Trim(Mid(sLine, 385, 128))
                    m_cPalmFields.Add(oPalmField)
                End If

                iLineCount = iLineCount + 1

            End If

        End While

        tr.Close()

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.GetDataFromLocalDataFile: " & Err.Number & " - " & Err.Description
        ' The reader is closed here too, so a parsing error does not keep the file open.
        If Not tr Is Nothing Then
            tr.Close()
        End If
        Return 1

    End Function

    ''' <summary>
    ''' Finds the first FaceFront image, fetches its blob when needed, logs the view in server mode,
    ''' and shows it scaled to fit a new "Image" tab.
    ''' </summary>
    Private Function DisplayFrontViewImage() As Integer

        On Error GoTo ErrorHandler

        Dim sStep As String = "start"

        Dim iRet As Integer
        Dim bFrontViewFound As Boolean
        Dim lIndex As Long
        Dim lTabHeight As Long
        Dim lTabWidth As Long
        Dim dblImageToTabRatio As Double
        Dim oInputStream As System.IO.Stream
        Dim oTabPage As TabPage
        Dim oPictureBox As PictureBox

        DisplayFrontViewImage = 1

        ' No images is not an error: the tab is simply not added.
        If m_cImages.Count = 0 Then
            DisplayFrontViewImage = 0
            Exit Function
        End If

        sStep = "get"

        bFrontViewFound = False

        ' After Exit For, lIndex points at the FaceFront entry; it is used only when
        ' bFrontViewFound is True.
        For lIndex = 1 To m_cImages.Count
            With CType(m_cImages(lIndex), MUGPDAClass.clsObject)
                If .ObjectCategoryCode = "FaceFront" Then
                    bFrontViewFound = True
                    Exit For
                End If
            End With
        Next

        If bFrontViewFound Then

            ' sStep names the last step reached and goes into the error text. The stream steps
            ' also record the blob length.
            sStep = "retb"

            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                ' RetrieveBlob gets the object's retrieved flag and blob, and the blob is read
                ' straight after, so this call must leave it filled. For the FingerLookupEx and
                ' local objects it is already filled.
                iRet = .RetrieveBlob(m_sSite, _
                                     m_sUserName, _
                                     CType(m_cImages(lIndex), MUGPDAClass.clsObject).O_ID, _
                                     CType(m_cImages(lIndex), MUGPDAClass.clsObject).IsBlobRetrieved, _
                                     CType(m_cImages(lIndex), MUGPDAClass.clsObject).Blob)
            End With
            If iRet <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError
                Return 1
            End If

            ' Only views of server objects are logged as "ObjectView"; a failed log fails the
            ' display.
            If m_bLocal = False And m_bFingerLookupEx = False Then
                sStep = "log"

                Dim sError As String = ""
                iRet = LogActionWithObject(m_sCommURL, m_sSQLServer, m_sDSN, _
                                           m_sDBUserName, m_sDBPassword, m_sSite, m_sUserName, _
                                           "ObjectView", CType(m_cImages(lIndex), MUGPDAClass.clsObject).O_ID, _
                                           sError)

                If iRet <> 0 Then
                    m_sLastError = "Logging Error: " & sError
                    Return 1
                End If
            End If

            sStep = "new stream :: " & CType(m_cImages(lIndex), MUGPDAClass.clsObject).Blob.Length
            ' The blob bytes are decoded into the bitmap kept in m_oFrontViewBitmap, which the
            ' verify response also shows and CleanUp disposes.
            oInputStream = New System.IO.MemoryStream(CType(m_cImages(lIndex), MUGPDAClass.clsObject).Blob)

            sStep = "new bmp fs :: " & CType(m_cImages(lIndex), MUGPDAClass.clsObject).Blob.Length
            m_oFrontViewBitmap = New Bitmap(oInputStream)

            oInputStream.Close()

            sStep = "new tab"
            oTabPage = New TabPage
            oTabPage.Text = "Image"
            tabLayout.Controls.Add(oTabPage)
            ' The new tab is the last control, so its index is Count - 1, the value DisplayInit
            ' selects.
            m_iImageTabNumber = tabLayout.Controls.Count - 1

            sStep = "new pb"
            oPictureBox = New PictureBox
            oTabPage.Controls.Add(oPictureBox)

            lTabHeight = oTabPage.Height
            lTabWidth = oTabPage.Width

            sStep = "factor1"
            ' Fit to the tab height first, then to the width if that is too wide: a 640x480 image
            ' on a 240x200 tab gives 200/480 = 0.4167, too wide at 267, so the ratio becomes
            ' 240/640 = 0.375 and the box is 240x180.
            dblImageToTabRatio = lTabHeight / m_oFrontViewBitmap.Height()
            If m_oFrontViewBitmap.Width() * dblImageToTabRatio > lTabWidth Then
                sStep = "factor2"
                dblImageToTabRatio = lTabWidth / m_oFrontViewBitmap.Width()
                If m_oFrontViewBitmap.Height() * dblImageToTabRatio > lTabHeight Then
                    m_sLastError = "Error trying to scale the image"
                    Return 1
                End If
            End If

            sStep = "size"
            ' A 480x640 portrait image on the same tab keeps the height ratio 200/640 = 0.3125 and
            ' gets a 150x200 box.
            oPictureBox.Height = CType(m_oFrontViewBitmap.Height() * dblImageToTabRatio, Integer)
            oPictureBox.Width = CType(m_oFrontViewBitmap.Width() * dblImageToTabRatio, Integer)

            sStep = "loc"
            oPictureBox.Top = 5
            ' Centered on the form's width, 5 px from the top of the tab.
            oPictureBox.Left = CType((Me.Width() - oPictureBox.Width()) / 2, Integer)

            sStep = "size2"
            oPictureBox.SizeMode = PictureBoxSizeMode.StretchImage

            sStep = "img"
            oPictureBox.Image = m_oFrontViewBitmap

        End If

        DisplayFrontViewImage = 0
        Exit Function

ErrorHandler:
        m_sLastError = "frmCapture.DisplayFrontViewImage (" & sStep & "): " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Shows the caller's compare image in a "Comp Image" tab, scaled as the front view is.
    ''' </summary>
    Private Function DisplayCompareImage() As Integer

        On Error GoTo ErrorHandler

        Dim sStep As String = "start"

        Dim lTabHeight As Long
        Dim lTabWidth As Long
        Dim dblImageToTabRatio As Double
        Dim oInputStream As System.IO.Stream
        Dim oTabPage As TabPage
        Dim oPictureBox As PictureBox

        DisplayCompareImage = 1

        ' A length below 1 means no compare image was given, which is not an error.
        If m_lCompareImageLength < 1 Then
            DisplayCompareImage = 0
            Exit Function
        End If

        sStep = "new stream :: " & m_lCompareImageLength
        ' The image is decoded from the byte array the caller set, and CleanUp disposes it later.
        oInputStream = New System.IO.MemoryStream(m_oCompareImageByteArray)

        sStep = "new bmp :: " & m_oCompareImageByteArray.Length.ToString
        m_oCompareBitmap = New Bitmap(oInputStream)

        oInputStream.Close()

        sStep = "new tab"
        oTabPage = New TabPage
        oTabPage.Text = "Comp Image"
        tabLayout.Controls.Add(oTabPage)

        sStep = "new pb"
        oPictureBox = New PictureBox
        oTabPage.Controls.Add(oPictureBox)

        lTabHeight = oTabPage.Height
        lTabWidth = oTabPage.Width

        ' The same two-step fit: tab height first, then tab width when the scaled width overflows.
        dblImageToTabRatio = lTabHeight / m_oCompareBitmap.Height()
        If m_oCompareBitmap.Width() * dblImageToTabRatio > lTabWidth Then
            dblImageToTabRatio = lTabWidth / m_oCompareBitmap.Width()
            If m_oCompareBitmap.Height() * dblImageToTabRatio > lTabHeight Then
                m_sLastError = "Error trying to scale the compare image."
                Return 1
            End If
        End If

        oPictureBox.Height = CType(m_oCompareBitmap.Height() * dblImageToTabRatio, Integer)
        oPictureBox.Width = CType(m_oCompareBitmap.Width() * dblImageToTabRatio, Integer)
        oPictureBox.Top = 5
        oPictureBox.Left = CType((Me.Width - oPictureBox.Width) / 2, Integer)

        oPictureBox.SizeMode = PictureBoxSizeMode.StretchImage

        oPictureBox.Image = m_oCompareBitmap

        ' Comparing needs both images, so the menu is enabled only when a FingerLookupEx front
        ' image is present as well.
        If m_lFingerLookupExFrontImageLength > 1 Then
            mnuImagesCompare.Enabled = True
        End If

        DisplayCompareImage = 0
        Exit Function

ErrorHandler:
        m_sLastError = "frmCapture.DisplayCompareImage (" & sStep & "): " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Saves the screen's values for the current mode. On failure it re-enables the buttons and
    ''' always enables Cancel, so the user can correct the input or leave.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnSave.Click

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' Disabled so a second tap cannot start another save while this one runs.
        DisableButtons()

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Record")

        If m_bEnrollApp Then
            iRet = SaveRecordForEnroll()
            If iRet <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                MsgBox(m_sLastError, _
                       MsgBoxStyle.OkOnly, _
                       Me.Text)
                EnableButtons()
                ' Forced on after EnableButtons, since the user's rights might otherwise leave no
                ' way out after a failed save.
                btnCancel.Enabled = True
                Exit Sub
            End If
        Else
            iRet = SaveRecord()
            If iRet <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                MsgBox(m_sLastError, _
                       MsgBoxStyle.OkOnly, _
                       Me.Text)
                EnableButtons()
                btnCancel.Enabled = True
                Exit Sub
            End If
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        EnableButtons()

        ' EnrollApp saves only into the caller's values, so the form closes with OK True. A server
        ' save keeps the form open on the saved record.
        If m_bEnrollApp Then
            CleanUp()
            m_bOK = True
            Me.Close()
        End If

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()
        MsgBox("frmCapture.btnSave_Click: " & Err.Number & " - " & Err.Description, _
                  MsgBoxStyle.OkOnly, _
                  Me.Text)

    End Sub

    ''' <summary>
    ''' Pushes the inputs into the record DB, checks the required fields, inserts or updates the
    ''' record, runs PostFill, shows the stored values again and runs CheckRec.
    ''' </summary>
    Private Function SaveRecord() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim iRequiredFieldsNotMet As Integer
        Dim sRequiredFieldTag As String
        Dim bInsert As Boolean

        ' Control values must reach the record DB before the required-field check, which examines
        ' the record and not the controls.
        iRet = SaveInputValuesInRecordDB()
        If iRet <> 0 Then
            Return 1
        End If

        ' iRequiredFieldsNotMet = 1 means a required field is empty, and sRequiredFieldTag names
        ' it.
        iRet = m_oRecordDB.CheckRequiredFields(sRequiredFieldTag, _
                                               iRequiredFieldsNotMet)
        If iRet <> 0 Then
            m_sLastError = "Check Required Fields Error: " & m_oRecordDB.LastError
            Return 1
        End If

        If iRequiredFieldsNotMet = 1 Then
            m_sLastError = "Please fill in required field: " & sRequiredFieldTag
            Return 1
        End If

        ' The same call inserts a new record and updates an existing one.
        iRet = m_oRecordDB.InsertAndUpdate()
        If iRet <> 0 Then
            m_sLastError = "Insert/Update Error: " & m_oRecordDB.LastError
            Return 1
        End If

        ' The ids are kept in sync because an insert assigns them, and later saves and dialogs use
        ' them.
        m_sTop_R_ID = m_oRecordDB.Top_R_ID
        m_sR_ID = m_oRecordDB.R_ID

        ' After PostFill the record is read again so the screen shows what the server stored.
        If m_oRecordDB.PostFillProc <> "" Then

            iRet = m_oRecordDB.PostFill()
            If iRet <> 0 Then
                m_sLastError = "Post Fill Error: " & m_oRecordDB.LastError
                Return 1
            End If

            'Setting m_bInsert to False, retrieves the record from
            'which ever table it was saved to...*which* table...
            'Main or OverFlow
            bInsert = m_bInsert

            ' With R_ID set, GetRecordForDisplay retrieves and sets m_bInsert False. The value
            ' saved just before is put back, so the Save and Cancel rules still treat the record
            ' as new.
            iRet = GetRecordForDisplay()

            m_bInsert = bInsert

            If iRet <> 0 Then
                Return 1
            End If

        End If

        ' The controls are refilled from the record DB, so the screen shows the stored form of
        ' each value.
        iRet = RefreshDataScreenValues()
        If iRet <> 0 Then
            Return 1
        End If

        Dim iResult As Integer
        Dim sResult As String
        ' CheckRec runs after the record is already saved; iResult 1 means accepted, and anything
        ' else reports its text or a default message.
        iRet = m_oRecordDB.CheckRec(iResult, sResult)
        If iRet <> 0 Then
            m_sLastError = "Check Rec Error: " & m_oRecordDB.LastError()
            Return 1
        End If
        If iResult <> 1 Then 'Record should be good to go.  Report to user if it is not.
            sResult = Trim(sResult)
            If Len(sResult) = 0 Then
                sResult = "Please check record and verify all fields are correct."
            End If
            m_sLastError = sResult
            Return 1
        End If


        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveRecord: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Copies each control's trimmed value into m_sFingerLookupExValues at the position whose name
    ''' matches the field's tag. The caller reads the results from there.
    ''' </summary>
    Private Function SaveRecordForEnroll() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim lIndex As Integer
        Dim oPalmField As MUGPDAClass.clsPalmField
        Dim sError As String
        Dim sValue As String

        SaveRecordForEnroll = 1

        ' Each palm field's control is looked up by tag with the field's own type code.
        For Each oPalmField In m_cPalmFields

            iRet = GetLayoutInputValue(m_cControls, oPalmField.Tag, oPalmField.FieldTypeCode, sValue, sError)
            If iRet <> 0 Then
                m_sLastError = sError
                Return 1
            End If
            sValue = Trim(sValue)

            ' Only the first m_iFingerLookupExCount names are searched; a tag with no matching
            ' name is left out.
            For lIndex = 0 To m_iFingerLookupExCount - 1
                If oPalmField.Tag = m_sFingerLookupExFields(lIndex) Then
                    m_sFingerLookupExValues(lIndex) = sValue
                    Exit For
                End If
            Next

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveRecordForEnroll: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Writes the record to ldb\{R_ID}.ldb under m_sPath: the R_ID line, one line per field, the
    ''' front view and template lines, and a final "Z" line.
    ''' </summary>
    Private Function SaveLocalRecord() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim sLocalPath As String = m_sPath & "ldb\"
        Dim sLocalFileName As String
        Dim oLocalFileStream As System.IO.TextWriter

        SaveLocalRecord = 1

        ' An id that already starts with "{" is used as is, anything else is wrapped: "ABC" and
        ' "{ABC}" both give {ABC}.ldb.
        If Mid(m_sR_ID, 1, 1) = "{" Then
            sLocalFileName = sLocalPath & m_sR_ID & ".ldb"
        Else
            sLocalFileName = sLocalPath & "{" & m_sR_ID & "}.ldb"
        End If

        If System.IO.Directory.Exists(sLocalPath) = False Then
            System.IO.Directory.CreateDirectory(sLocalPath)
        End If

        ' An existing file is deleted first, so each save replaces the whole record.
        If System.IO.File.Exists(sLocalFileName) Then
            System.IO.File.Delete(sLocalFileName)
        End If

        ' The writer is passed to both helpers below, which add their lines in order before the
        ' closing "Z".
        oLocalFileStream = System.IO.File.CreateText(sLocalFileName)

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Data Local")
        iRet = SaveInputValuesLocal(oLocalFileStream)
        If iRet <> 0 Then
            ' The file name is always set by now, so this close always runs; the partial file
            ' stays on disk.
            If sLocalFileName <> "" Then
                oLocalFileStream.Close()
            End If
            Return 1
        End If

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Images Local")
        iRet = SaveImagesLocal(sLocalPath, sLocalFileName, oLocalFileStream)
        If iRet <> 0 Then
            If sLocalFileName <> "" Then
                oLocalFileStream.Close()
            End If
            Return 1
        End If

        ' The "Z" line marks the end of the record for GetDataFromLocalDataFile.
        oLocalFileStream.WriteLine("Z")
        oLocalFileStream.Close()

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveLocalRecord: " & Err.Number & " - " & Err.Description
        If sLocalFileName <> "" Then
            oLocalFileStream.Close()
        End If
        Return 1

    End Function

    ''' <summary>
    ''' Writes the R_ID line and one fixed-width line per palm field: prompt, tag, type code and
    ''' MaxLen padded to 128 characters each, then the value.
    ''' </summary>
    Private Function SaveInputValuesLocal(ByRef oLocalFileStream As System.IO.TextWriter) As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim oPalmField As MUGPDAClass.clsPalmField
        Dim sCodeId As String
        Dim sError As String
        Dim sValue As String
        Dim sPrompt As String
        Dim sTag As String
        Dim sFieldTypeCode As String
        Dim sMaxLen As String
        Dim sMyLine As String

        SaveInputValuesLocal = 1

        ' "R_ID" padded to 128 characters, then the id, so a reader finds the id from character
        ' 129.
        sPrompt = PadWithSpaces("R_ID", 128)
        sMyLine = sPrompt & _
                    m_sR_ID
        oLocalFileStream.WriteLine(sMyLine)

        For Each oPalmField In m_cPalmFields

            iRet = GetLayoutInputValue(m_cControls, oPalmField.Tag, oPalmField.FieldTypeCode, sValue, sError)
            If iRet <> 0 Then
                m_sLastError = sError
                Return 1
            End If

            sValue = Trim(sValue)

            ' A coded field passes its trimmed text through GetCodeById and stores what comes back
            ' in sCodeId; an empty value is written empty.
            If m_oRecordDB.IsFieldCoded(oPalmField.Tag) = True Then
                If sValue <> String.Empty And Len(sValue) <> 0 Then
                    m_oRecordDB.GetCodeById(oPalmField.Tag, sValue, sCodeId)
                    sValue = sCodeId
                End If
            End If

            ' The file holds one line per field, so line breaks in a value are written as spaces.
            sValue = System.Text.RegularExpressions.Regex.Replace(sValue, "\r\n|\r|\n", " ")

            sPrompt = PadWithSpaces(Trim(oPalmField.Prompt), 128)
            sTag = PadWithSpaces(Trim(oPalmField.Tag), 128)
            sFieldTypeCode = PadWithSpaces(Trim(oPalmField.FieldTypeCode), 128)
            sMaxLen = PadWithSpaces(Trim(oPalmField.MaxLen), 128)

            ' The value starts at character 513 after four 128-character columns, where
            ' GetDataFromLocalDataFile reads it.
            sMyLine = sPrompt & _
                      sTag & _
                      sFieldTypeCode & _
                      sMaxLen & _
                      sValue

            oLocalFileStream.WriteLine(sMyLine)

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveInputValuesLocal: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Appends spaces until the string is iLength long; "R_ID" padded to 128 becomes "R_ID"
    ''' followed by 124 spaces. A string already at or past iLength comes back unchanged.
    ''' </summary>
    Private Function PadWithSpaces(ByVal sValue As String, _
                                   ByVal iLength As Integer) As String

        ' Len counts Nothing as 0, so Nothing is padded to iLength spaces.
        While Len(sValue) < iLength
            sValue = sValue & " "
        End While

        Return sValue

    End Function

    ''' <summary>
    ''' Writes the first FaceFront blob beside the ldb file as .jpg, then each finger template the
    ''' server returns as a .tmpl file. Each file gets a line in the ldb naming it.
    ''' </summary>
    Private Function SaveImagesLocal(ByVal sLocalPath As String, _
                                     ByVal sLocalFileName As String, _
                                     ByRef oLocalFileStream As System.IO.StreamWriter) As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim lCount As Long
        Dim oFingerImage() As Object
        Dim sPrint As String

        Dim oJpgFileStream As System.IO.FileStream
        Dim sJpgFile As String
        Dim oPrintTemplateFileStream As System.IO.FileStream
        Dim sPrintTemplateFile As String
        Dim oObject As MUGPDAClass.clsObject
        Dim oTemplateImage() As Byte

        Dim sTag As String
        Dim sValue As String
        Dim sCombined As String

        SaveImagesLocal = 1

        'Save the Front View image
        For lCount = 1 To m_cImages.Count
            ' Only the first FaceFront object is written; the loop stops after it.
            m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Image Local")
            oObject = m_cImages(lCount)

            If oObject.ObjectCategoryCode = "FaceFront" Then
                ' Objects from the server list carry no bytes until fetched, so the blob is
                ' retrieved here when needed.
                If oObject.IsBlobRetrieved = False Then
                    With m_oMUGPDACommXML
                        .CommURL = m_sCommURL
                        .SQLServer = m_sSQLServer
                        .DSN = m_sDSN
                        .DBUserName = m_sDBUserName
                        .DBPassword = m_sDBPassword
                        iRet = .RetrieveBlob(m_sSite, _
                                             m_sUserName, _
                                             oObject.O_ID, _
                                             oObject.IsBlobRetrieved, oObject.Blob)
                    End With
                    If iRet <> 0 Then
                        m_sLastError = m_oMUGPDACommXML.LastError()
                        Return 1
                    End If
                End If

                ' The image is named after the ldb file, for example {ABC}.ldb.jpg, the name
                ' RetrieveImages looks for in local mode.
                sJpgFile = sLocalFileName & ".jpg"
                If System.IO.File.Exists(sJpgFile) Then
                    System.IO.File.Delete(sJpgFile)
                End If
                oJpgFileStream = System.IO.File.Create(sJpgFile)

                oJpgFileStream.Write(oObject.Blob, 0, oObject.Blob.Length)
                oJpgFileStream.Close()

                ' The line is the tag and the category, each padded to 128 characters, then the
                ' jpg path.
                sTag = PadWithSpaces("DWPEXPORTIMAGE", 128)
                sValue = PadWithSpaces("FaceFront", 128)

                sCombined = sTag & _
                            sValue & _
                            sJpgFile
                oLocalFileStream.WriteLine(sCombined)

                Exit For
            End If
        Next

        'Now save off the multiple prints stored in the array
        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Prints Local")
        ' Fetches the templates for this record into the shared comm object: Images() gives one
        ' byte array per row and Data() gives each row's finger.
        iRet = m_oMUGPDACommXML.RetrieveFingerprintTemplates(m_sFPMatcher, m_sSite, m_sUserName, m_sR_ID)
        If iRet <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError()
            Return 1
        End If

        ' Copied once before the loop; the finger names are read from Data() inside it, as no
        ' other call runs in between.
        oFingerImage = m_oMUGPDACommXML.Images()

        For lCount = 0 To m_oMUGPDACommXML.NumRows() - 1

            m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Print Local (" & (lCount + 1).ToString & ")")

            oTemplateImage = oFingerImage(lCount)

            sPrint = m_oMUGPDACommXML.Data()(lCount) 'a "finger"

            ' The template file is named after the ldb file and the finger, for example
            ' {ABC}.ldb.X.bmp.tmpl for finger X.
            sPrintTemplateFile = sLocalFileName & "." & sPrint & ".bmp.tmpl"
            If System.IO.File.Exists(sPrintTemplateFile) Then
                System.IO.File.Delete(sPrintTemplateFile)
            End If
            oPrintTemplateFileStream = System.IO.File.Create(sPrintTemplateFile)

            oPrintTemplateFileStream.Write(oTemplateImage, 0, oTemplateImage.Length)
            oPrintTemplateFileStream.Close()

            ' The line is the tag and the finger, each padded to 128 characters, then the template
            ' path.
            sTag = PadWithSpaces("DWPEXPORTTEMPLATE", 128)
            sValue = PadWithSpaces(sPrint, 128)

            sCombined = sTag & _
                        sValue & _
                        sPrintTemplateFile
            oLocalFileStream.WriteLine(sCombined)

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveImagesLocal: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Copies every palm field's trimmed control value into the record DB, as a set code for coded
    ''' fields or as a plain value for the rest.
    ''' </summary>
    Private Function SaveInputValuesInRecordDB() As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim oPalmField As MUGPDAClass.clsPalmField
        Dim sCodeId As String
        Dim sError As String
        Dim sValue As String

        SaveInputValuesInRecordDB = 1

        For Each oPalmField In m_cPalmFields

            ' Any previous codes are cleared first, so a field ends up with at most the one code
            ' set below.
            If m_oRecordDB.IsFieldCoded(oPalmField.Tag) = True Then
                m_oRecordDB.ClearCodes(oPalmField.Tag)
            End If

            iRet = GetLayoutInputValue(m_cControls, oPalmField.Tag, oPalmField.FieldTypeCode, sValue, sError)
            If iRet <> 0 Then
                m_sLastError = sError
                Return 1
            End If
            sValue = Trim(sValue)

            ' An empty value on a coded field leaves it with no code set; otherwise the id from
            ' GetCodeById is set on.
            If m_oRecordDB.IsFieldCoded(oPalmField.Tag) = True Then
                If sValue <> String.Empty And Len(sValue) <> 0 Then
                    m_oRecordDB.GetCodeById(oPalmField.Tag, sValue, sCodeId)
                    m_oRecordDB.SetFieldCodeOn(oPalmField.Tag, sCodeId)
                End If
            Else
                ' Plain fields are always written, including empty strings, so clearing a control
                ' clears the stored value.
                m_oRecordDB.SetFieldVal(oPalmField.Tag, sValue)
            End If

        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.SaveInputValuesInRecordDB: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Opens the image viewer for this record with the current image fields and list, then reloads
    ''' the list from the server.
    ''' </summary>
    Private Sub mnuImagesView_Click(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles mnuImagesView.Click

        On Error GoTo ErrorHandler

        Dim oClsMUGPDAImageUI As New MUGPDAImageUI.clsMUGPDAImageUI
        Dim iRet As Integer

        With oClsMUGPDAImageUI
            'will be m_sCommURL passed in when called from
            'PDARuleEngine as an embedded app
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            .Top_D_ID = m_sTop_D_ID
            .Parent_D_ID = m_sParent_D_ID
            .D_ID = m_sD_ID
            .Top_R_ID = m_sTop_R_ID
            .Parent_R_ID = m_sParent_R_ID
            .R_ID = m_sR_ID
            ' The viewer gets this form's record DB and collections as they are.
            .RecordDB = m_oRecordDB
            .ImageFields = m_cImageFields
            .Images = m_cImages

            .Display()

        End With

        ' m_cImages is replaced, so CheckForImageInField and SaveImagesLocal see the server's
        ' current list after the viewer closes.
        iRet = RetrieveImages()
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, _
                   MsgBoxStyle.OkOnly, _
                   Me.Text)
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        MsgBox("frmCapture.mnuImagesView_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Lets the user pick an image field and take a facial image into it, then reloads the image
    ''' list.
    ''' </summary>
    Private Sub mnuImagesAdd_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles mnuImagesAdd.Click

        On Error GoTo ErrorHandler

        Dim oChooseImageField As New frmChooseImageField
        Dim oField As MUGPDAClass.clsField
        Dim sFI_ID As String
        Dim bImageExists As Boolean
        Dim bOK As Boolean
        Dim oClsMUGPDAImportUI As MUGPDAImportUI.clsImportUI
        Dim sInD_ID As String
        Dim sInParent_D_ID As String
        Dim sInF_ID As String
        Dim sInParent_R_ID As String
        Dim sInR_ID As String
        Dim iRet As Integer

        ' The menu is enabled only with image fields, so this just guards against an empty list.
        If m_cImageFields.Count = 0 Then Exit Sub
        bOK = oChooseImageField.Display(m_cImageFields, oField)
        If bOK = False Then Exit Sub

        'An image already stored in the chosen field
        'must be deleted before another can be taken
        sInD_ID = oField.D_ID
        sInF_ID = oField.F_ID
        ' A field of this form's own D_ID attaches the image to this record; its FI_ID is read
        ' from the record's field with the chosen field's tag.
        If sInD_ID = m_sD_ID Then
            iRet = CheckForImageInField(sInF_ID, bImageExists)
            If iRet <> 0 Then
                MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If
            If bImageExists = True Then
                MsgBox("An Image is already stored in that Field.  The image must be deleted before another can be taken.", _
                       MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If
            sInParent_D_ID = ""
            sInParent_R_ID = ""
            m_oRecordDB.GetFieldVal(oField.Tag, sFI_ID)
            sInR_ID = m_sR_ID
        Else
            ' A field with another D_ID is passed with this record as parent and with empty R_ID
            ' and FI_ID.
            sInParent_D_ID = m_sD_ID
            sInParent_R_ID = m_sR_ID
            sFI_ID = ""
            sInR_ID = ""
        End If

        oClsMUGPDAImportUI = New MUGPDAImportUI.clsImportUI
        With oClsMUGPDAImportUI
            'will be m_sCommURL passed in when called from
            'PDARuleEngine as an embedded app
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            .Top_D_ID = m_sTop_D_ID
            .Parent_D_ID = sInParent_D_ID
            .D_ID = sInD_ID
            .Top_R_ID = m_sTop_R_ID
            .Parent_R_ID = sInParent_R_ID
            .R_ID = sInR_ID
            .F_ID = sInF_ID
            .FI_ID = sFI_ID
            ' Facial images from the camera are stored compressed.
            .Compress = True
            .ImageType = MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.FromCamera
            .DisplayType = MUGPDAImportUI.clsImportUI.MUGPDAImportType.Facial
            bOK = .Display()
        End With
        If bOK = False Then Exit Sub

        ' Reloaded only when the import reports success; a cancelled import leaves m_cImages as it
        ' was.
        iRet = RetrieveImages()
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, _
                   MsgBoxStyle.OkOnly, _
                   Me.Text)
            Exit Sub
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()
        MsgBox("frmCapture.mnuImagesAdd_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Sets bImageExists True when an object in m_cImages has the given F_ID; an empty list leaves
    ''' it False.
    ''' </summary>
    Private Function CheckForImageInField(ByVal sF_ID As String, _
                                          ByRef bImageExists As Boolean) As Integer

        On Error GoTo ErrorHandler

        Dim lIndex As Long
        Dim oObject As MUGPDAClass.clsObject

        CheckForImageInField = 1

        bImageExists = False

        ' Linear scan that stops at the first object with a matching F_ID.
        For lIndex = 1 To m_cImages.Count()
            oObject = m_cImages(lIndex)
            If oObject.F_ID = sF_ID Then
                bImageExists = True
                Exit For
            End If
        Next

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.CheckForImageInField: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Captures a fingerprint into the record's fingerprint field, stored under this record as
    ''' parent, then reloads the image list.
    ''' </summary>
    Private Sub mnuFingerEnroll_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles mnuFingerEnroll.Click

        On Error GoTo ErrorHandler

        Dim oClsMUGPDAImportUI As New MUGPDAImportUI.clsImportUI
        Dim bOK As Boolean
        Dim iRet As Integer

        With oClsMUGPDAImportUI
            'will be m_sCommURL passed in when called from
            'PDARuleEngine as an embedded app
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            .Top_D_ID = m_sTop_D_ID
            .Parent_D_ID = m_sD_ID
            ' The fingerprint field's own D_ID and F_ID are used. The menu is enabled only when
            ' that field is defined, so it is set here.
            .D_ID = m_oFingerprintImageField.D_ID
            .Top_R_ID = m_sTop_R_ID
            .Parent_R_ID = m_sR_ID
            .F_ID = m_oFingerprintImageField.F_ID
            .ImageType = MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.FromCamera
            .DisplayType = MUGPDAImportUI.clsImportUI.MUGPDAImportType.Fingerprint

            bOK = .Display()
        End With
        If bOK = False Then Exit Sub

        ' Reloaded only on success, so the new print is in m_cImages for a later local save.
        iRet = RetrieveImages()
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, _
                   MsgBoxStyle.OkOnly, _
                   Me.Text)
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        MsgBox("frmCapture.mnuFingerEnroll_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Captures a finger and checks it: in local mode against the template file saved for that
    ''' finger, otherwise on the server, then shows the result with the front view bitmap.
    ''' </summary>
    Private Sub mnuFingerVerify_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles mnuFingerVerify.Click

        On Error GoTo ErrorHandler

        Dim iRet As Integer
        Dim bOK As Boolean
        Dim bVerified As Boolean
        Dim oFingerImage() As Byte
        Dim oImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType
        Dim sFinger As String
        Dim iVerified As Integer
        Dim dlgResult As System.Windows.Forms.DialogResult
        Dim oVerifyResponse As MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse

        Dim sFingerImageFile As String = m_sPath & "FingerImage.bmp"
        Dim oFingerImageStream As System.IO.FileStream

        Dim oClsMUGPDAImportUI As New MUGPDAImportUI.clsImportUI
        Dim sLocalTemplateFile As String

        ' Local mode asks for the raw bytes, uncompressed, so they can be written as a file for
        ' the matcher.
        If m_bLocal Then

            oClsMUGPDAImportUI.ReturnImageByteArrayToCaller = True
            oClsMUGPDAImportUI.ImageType = MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.FromCamera
            oClsMUGPDAImportUI.DisplayType = MUGPDAImportUI.clsImportUI.MUGPDAImportType.Fingerprint
            oClsMUGPDAImportUI.Local = m_bLocal
            oClsMUGPDAImportUI.Compress = False

            bOK = oClsMUGPDAImportUI.Display()
            If bOK = False Then Exit Sub

            oFingerImage = oClsMUGPDAImportUI.ImageByteArray
            oImageType = oClsMUGPDAImportUI.ImageType
            sFinger = oClsMUGPDAImportUI.Finger

            ' The old FingerImage.bmp is deleted first, because FileMode.CreateNew raises when the
            ' file exists.
            If System.IO.File.Exists(sFingerImageFile) Then
                System.IO.File.Delete(sFingerImageFile)
            End If
            oFingerImageStream = New System.IO.FileStream(sFingerImageFile, IO.FileMode.CreateNew, IO.FileAccess.Write)

            oFingerImageStream.Write(oFingerImage, 0, oFingerImage.Length)
            oFingerImageStream.Close()

            Dim oFPMatcher As New MUGPDAFPMatcher.clsMUGPDAFPMatcher

            ' The template name follows SaveImagesLocal's pattern:
            ' ldb\<R_ID>.ldb.<finger>.bmp.tmpl.
            sLocalTemplateFile = m_sPath & _
                                 "ldb\" & m_sR_ID & ".ldb." & sFinger & ".bmp.tmpl"

            If System.IO.File.Exists(sLocalTemplateFile) = False Then
                MsgBox("Template does not exist in local database for that finger (" & sFinger & ").", MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If

            ' The template is loaded before the capture file is matched against it.
            iRet = oFPMatcher.LoadTemplateFromFile(sLocalTemplateFile)
            If iRet <> 0 Then
                MsgBox(oFPMatcher.LastError(), MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If

            m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Verifying")

            ' bVerified reports the match, and any error shows the matcher's LastError.
            iRet = oFPMatcher.VerifyFingerFromFile(sFingerImageFile, bVerified)

            If iRet <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                MsgBox(oFPMatcher.LastError(), MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If
            m_oMUGPDADisplayStatus.HideStatus()
            oVerifyResponse = New MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse
            oVerifyResponse.Display(MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse.FingerVerifyType.ftVeriPad, bVerified, m_oFrontViewBitmap)

        ElseIf m_bLocal = False Then

            ' In server mode the capture goes into the fingerprint field under this record, and
            ' the bytes are returned for verification.
            With oClsMUGPDAImportUI
                'will be m_sCommURL passed in when called from
                'PDARuleEngine as an embedded app
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                .UserName = m_sUserName
                .Password = m_sPassword
                .Site = m_sSite
                .SI_ID = m_sSI_ID
                .Top_D_ID = m_sTop_D_ID
                .Parent_D_ID = m_sD_ID
                .D_ID = m_oFingerprintImageField.D_ID
                .F_ID = m_oFingerprintImageField.F_ID
                .ReturnImageByteArrayToCaller = True
                .ImageType = MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.FromCamera
                .DisplayType = MUGPDAImportUI.clsImportUI.MUGPDAImportType.Fingerprint
                .Local = m_bLocal
                .Compress = Not m_bLocal

                bOK = .Display()
            End With
            If bOK = False Then Exit Sub

            oFingerImage = oClsMUGPDAImportUI.ImageByteArray
            oImageType = oClsMUGPDAImportUI.ImageType
            sFinger = oClsMUGPDAImportUI.Finger

            ' Starting from Retry and a failure code makes the loop run at least once.
            dlgResult = DialogResult.Retry
            iRet = 1
            ' A failed verification is retried until it succeeds or the user picks Cancel, and
            ' Cancel ends without a result.
            While iRet <> 0 And dlgResult = DialogResult.Retry
                m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Verifying")
                iRet = DoFingerVerify(oFingerImage, oClsMUGPDAImportUI.GetImageTypeFileExtension, _
                                      sFinger, iVerified)
                If iRet <> 0 Then
                    m_oMUGPDADisplayStatus.HideStatus()
                    dlgResult = MsgBox(m_sLastError, MsgBoxStyle.RetryCancel, Me.Text)
                End If
            End While

            m_oMUGPDADisplayStatus.HideStatus()
            If iRet <> 0 Then Exit Sub

            oVerifyResponse = New MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse
            ' The server reports a match as iVerified = 1.
            oVerifyResponse.Display(MUGPDAFingerVerifyResponse.clsMUGPDAFingerVerifyResponse.FingerVerifyType.ftVeriPad, iVerified = 1, m_oFrontViewBitmap)

        End If

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()

        MsgBox("frmCapture.mnuFingerVerify_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Sends the captured bytes, their file type and the finger to the server for checking against
    ''' the top record. iVerified receives the server's answer.
    ''' </summary>
    Private Function DoFingerVerify(ByRef oFingerImage() As Byte, _
                                    ByVal sFileType As String, _
                                    ByVal sFinger As String, _
                                    ByRef iVerified As Integer) As Integer

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        DoFingerVerify = 1

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            ' The top level ids, Top_D_ID and Top_R_ID, are sent, not this record's own D_ID and
            ' R_ID.
            iRet = .VerifyFingerprint(m_sSite, _
                                      m_sUserName, _
                                      m_sTop_D_ID, _
                                      m_sTop_R_ID, _
                                      sFinger, _
                                      sFileType, _
                                      oFingerImage, _
                                      iVerified)
        End With
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            m_sLastError = "Unable to complete verification process: " & m_oMUGPDACommXML.LastError()
            Return 1
        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmCapture.DoFingerVerify: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Saves the record to the local ldb file and keeps the form open; on failure Cancel is forced
    ''' on as in btnSave_Click.
    ''' </summary>
    Private Sub btnLocal_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles btnLocal.Click

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        DisableButtons()

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Saving Local Record")

        iRet = SaveLocalRecord()
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, _
                   MsgBoxStyle.OkOnly, _
                   Me.Text)

            EnableButtons()
            btnCancel.Enabled = True

            Exit Sub
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        ' Buttons come back from the mode flags and rights, as after any other action.
        EnableButtons()

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()
        MsgBox("frmCapture.btnLocal_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Frees the bitmaps and image data and closes with OK False.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnCancel.Click

        CleanUp()

        m_bOK = False

        Me.Close()

    End Sub

    ''' <summary>
    ''' Frees the two bitmaps and drops the image list and the FingerLookupEx front image before the
    ''' form closes or a new hit is loaded.
    ''' </summary>
    Private Function CleanUp() As Integer

        CleanUp = 1

        On Error GoTo ErrorHandler

        ' Each bitmap is disposed once and its field cleared, so a second CleanUp does nothing.
        If Not m_oFrontViewBitmap Is Nothing Then
            m_oFrontViewBitmap.Dispose()
            m_oFrontViewBitmap = Nothing
        End If

        If Not m_oCompareBitmap Is Nothing Then
            m_oCompareBitmap.Dispose()
            m_oCompareBitmap = Nothing
        End If

        'clear memory of this now unused info
        m_cImages = Nothing
        ' The length 0 and the one-byte array together mean no front image: RetrieveImages and
        ' DisplayCompareImage test the length only above 1.
        m_lFingerLookupExFrontImageLength = 0
        ReDim m_oFingerLookupExFrontImageByteArray(0)

        Return 0

ErrorHandler:
        m_sLastError = "Error (" & Me.Name & ".CleanUp): " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Puts back the input panel state saved at Load.
    ''' </summary>
    Private Sub frmCapture_Closing(ByVal sender As System.Object, _
                                  ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        InputPanel1.Enabled = m_bInputPanelEnabled
    End Sub

    ''' <summary>
    ''' Escape in the form, the tabs or any of the three buttons runs the Cancel handler.
    ''' </summary>
    Private Sub DoKeyDown(ByVal sender As System.Object, _
                          ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown, _
                                                                                btnCancel.KeyDown, _
                                                                                tabLayout.KeyDown, _
                                                                                btnSave.KeyDown, _
                                                                                btnLocal.KeyDown

        If e.KeyCode = Keys.Escape Then
            btnCancel_Click(New Object, New EventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Opens the comparison form with both the compare image and the FingerLookupEx front image and
    ''' their lengths.
    ''' </summary>
    Private Sub mnuImagesCompare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesCompare.Click

        On Error GoTo ErrorHandler

        Dim oCompare As frmCompare

        oCompare = New frmCompare
        oCompare.Display(m_oCompareImageByteArray, m_lCompareImageLength, m_oFingerLookupExFrontImageByteArray, m_lFingerLookupExFrontImageLength)

        Exit Sub

ErrorHandler:
        MsgBox("Error (Compare): " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Writes a string as UTF-8 bytes through the byte overload.
    ''' </summary>
    Private Function WriteFile(ByVal sFileName As String, ByRef sFileContents As String) As Integer

        Dim oByteData() As Byte

        WriteFile = 1

        On Error GoTo ErrorHandler

        oByteData = System.Text.Encoding.UTF8.GetBytes(sFileContents)

        ' oByteData is a Byte array, so this call resolves to the byte overload and not to itself.
        Return WriteFile(sFileName, oByteData)

ErrorHandler:
        m_sLastError = "Error (" & Me.Name & ".WriteFile): " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Writes the bytes to sFileName, and FileMode.Create replaces any existing file.
    ''' </summary>
    Private Function WriteFile(ByVal sFileName As String, ByRef oFileContents() As Byte) As Integer

        Dim oFileStream As System.IO.FileStream

        WriteFile = 1

        On Error GoTo ErrorHandler

        oFileStream = New System.IO.FileStream(sFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        oFileStream.Write(oFileContents, 0, oFileContents.Length)
        oFileStream.Flush()
        oFileStream.Close()

        Return 0

ErrorHandler:
        m_sLastError = "Error (" & Me.Name & ".WriteFile): " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Moves to the next hit and redisplays it. It does nothing on the last hit.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        On Error GoTo ErrorHandler

        Dim iHitHold As Integer = m_iCurHit
        Dim iRet As Integer = 0

        ' Only below m_iNumHits; on hit 7 of 7 the click is ignored.
        If m_iCurHit < m_iNumHits Then

            m_iCurHit = m_iCurHit + 1

            iRet = RetrieveAndDisplayCurHit(True)
            If iRet <> 0 Then
                ' A failed fetch leaves the displayed hit in place, so the counter goes back to
                ' match it.
                m_iCurHit = iHitHold
                MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
                ' Restores the buttons, which may have stayed disabled if DisplayInit failed
                ' partway.
                EnableButtons()
                Exit Sub
            End If

        End If

        Exit Sub

ErrorHandler:
        MsgBox("frmCapture.btnNext_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Moves to the previous hit with the same restore-on-failure rule as Next; on hit 1 the click
    ''' is ignored.
    ''' </summary>
    Private Sub btnPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrev.Click

        On Error GoTo ErrorHandler

        Dim iHitHold As Integer = m_iCurHit
        Dim iRet As Integer = 0

        If m_iCurHit > 1 Then

            m_iCurHit = m_iCurHit - 1

            iRet = RetrieveAndDisplayCurHit(True)
            If iRet <> 0 Then
                m_iCurHit = iHitHold
                MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
                EnableButtons()
                Exit Sub
            End If

        End If

        Exit Sub

ErrorHandler:
        MsgBox("frmCapture.btnPrev_Click: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Fetches the current hit again without resetting the first-tab choice.
    ''' </summary>
    Private Sub mnuRefreshData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshData.Click

        On Error GoTo ErrorHandler


        Dim iRet As Integer = 0

        iRet = RetrieveAndDisplayCurHit(False)
        If iRet <> 0 Then
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
            EnableButtons()
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        MsgBox("frmCapture.mnuRefreshData: " & Err.Number & " - " & Err.Description, _
               MsgBoxStyle.OkOnly, _
               Me.Text)

    End Sub

    ''' <summary>
    ''' Fetches hit m_iCurHit of the search, or in Training mode reuses the current data, frees the
    ''' old pages and images, then rebuilds the screen with DisplayInit.
    ''' </summary>
    Private Function RetrieveAndDisplayCurHit(ByVal bResetFirstTabDisplay As Boolean) As Integer
        Dim iRet As Integer
        On Error GoTo ErrorHandler

        iRet = 0

        ' Next and Prev pass True so each new hit opens on the image tab; Refresh keeps the
        ' current setting.
        If bResetFirstTabDisplay = True Then
            m_sLocalDisplayFirstTab = "Image"
        End If

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Retrieving hit #" & m_iCurHit.ToString)

        If m_bTraining = False Then

            ' The hit is fetched before the shown one is cleared, so that a failed fetch leaves the
            ' shown hit, its image included, as it is. One-element placeholders are kept until the
            ' fetch fills them. The front image placeholder has length 1, which counts as no image.
            Dim sFields() As String = New String(0) {}
            Dim sValues() As String = New String(0) {}
            Dim iCount As Integer = 0
            Dim oFrontImage() As Byte = New Byte(0) {}

            m_oMUGPDACommXML.CommURL = m_sCommURL

            ' The arrays and count come back ByRef and are stored only after the call succeeds.
            iRet = m_oMUGPDACommXML.FPSSearchFetchResult(m_sSearchKey, _
                                                         m_iCurHit, _
                                                         sFields, _
                                                         sValues, _
                                                         iCount, _
                                                         oFrontImage)

            If iRet <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError
                m_oMUGPDADisplayStatus.HideStatus()
                Return 1
            End If

            'Clear all the old data that is no longer valid. The old pages are disposed first: a
            'page only taken off the tabs can still be painted, with the bitmaps CleanUp disposes.
            For iPage As Integer = tabLayout.TabPages.Count - 1 To 0 Step -1
                tabLayout.TabPages(iPage).Dispose()
            Next
            CleanUp()

            m_iFingerLookupExCount = iCount
            m_iImageTabNumber = -1
            m_sFingerLookupExFields = sFields
            m_sFingerLookupExValues = sValues
            m_oFingerLookupExFrontImageByteArray = oFrontImage

            ' Setting this to Nothing makes LoadPalmFields rebuild the fields from the new
            ' hit's names.
            m_cPalmFields = Nothing

            ' GetImageLength gives 0 for Nothing, and 1 for an unfilled placeholder, which still
            ' counts as no image.
            m_lFingerLookupExFrontImageLength = GetImageLength(m_oFingerLookupExFrontImageByteArray)
        Else
            ' Training mode pauses 1.5 seconds and rebuilds from the same fields and values.
            System.Threading.Thread.Sleep(1500)

            ' The hit is shown again from the same data. DisplayInit makes new pages and bitmaps,
            ' so the old ones are freed here, the pages before the bitmaps they show.
            For iPage As Integer = tabLayout.TabPages.Count - 1 To 0 Step -1
                tabLayout.TabPages(iPage).Dispose()
            Next
            If Not m_oFrontViewBitmap Is Nothing Then m_oFrontViewBitmap.Dispose()
            If Not m_oCompareBitmap Is Nothing Then m_oCompareBitmap.Dispose()
            m_oFrontViewBitmap = Nothing
            m_oCompareBitmap = Nothing
        End If

        m_oMUGPDADisplayStatus.HideStatus()
        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Displaying hit #" & m_iCurHit.ToString)

        ' A full rebuild from the FingerLookupEx arrays now set: fields, controls, values, image
        ' tabs and buttons.
        iRet = DisplayInit()
        If iRet <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            Return 1
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        Return 0
ErrorHandler:
        m_sLastError = "frmCapture.RetrieveAndDisplayCurHit: " & Err.Number & " - " & Err.Description
        Return 1

    End Function

    ''' <summary>
    ''' Trims trailing spaces and turns each CR, LF or CRLF into CRLF. "a" LF "b" becomes "a" CRLF
    ''' "b" in the first step; CR becoming CRLF then gives CR LF LF, and the last step folds that
    ''' back to CRLF.
    ''' </summary>
    Private Function GetDisplayText(ByVal sText As String) As String

        ' Only trailing spaces are removed; leading spaces and trailing line breaks are kept.
        GetDisplayText = Microsoft.VisualBasic.RTrim(sText)
        GetDisplayText = Replace(GetDisplayText, vbLf, vbCrLf)
        GetDisplayText = Replace(GetDisplayText, vbCr & vbCr, vbCr)
        GetDisplayText = Replace(GetDisplayText, vbCr, vbCrLf)
        GetDisplayText = Replace(GetDisplayText, vbLf & vbLf, vbLf)

        Return GetDisplayText

    End Function

    ''' <summary>
    ''' Returns the array's length, or 0 when reading it raises, as it does for Nothing.
    ''' </summary>
    Private Function GetImageLength(ByRef oImage() As Byte) As Integer

        Try
            Return oImage.Length
        Catch oEx As Exception
            Return 0
        End Try

    End Function

#End Region

End Class
