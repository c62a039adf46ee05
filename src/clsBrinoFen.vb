' Holds the settings for one capture session as plain properties and hands all of them to a new
' frmCapture form when Display is called. Callers must set the properties before calling Display,
' because Display reads the fields only at that moment and copies each one onto the form before
' showing it. After the form's own Display returns, and only when EnrollApp is true, the form's OK
' flag and its FingerLookupExValues array are read back into this object. The caller can then read
' them through the OK and FingerLookupExValues properties; no other form result is copied back.
Option Strict Off
Option Explicit On

Imports MUGPDAClass
Imports System

Public Class clsBrinoFen
	
	''' <summary>
	''' These connection and database settings are never used inside this class; Display passes them
	''' to the form unchanged.
	''' </summary>
	Private m_sCommURL As String
	Private m_sSQLServer As String
	Private m_sDSN As String
	Private m_sDBUserName As String
	Private m_sDBPassword As String
	
	Private m_sSite As String
	Private m_sSI_ID As String
	
	Private m_sUserName As String
	Private m_sPassword As String

	''' <summary>
	''' The D_ID and R_ID groups each hold a top, parent and own identifier, and Display copies all
	''' six to the form.
	''' </summary>
	Private m_sTop_D_ID As String
	Private m_sParent_D_ID As String
	Private m_sD_ID As String
	
	' 2.1.3 10/2/05
	Private m_sTop_R_ID As String
	Private m_sParent_R_ID As String
	Private m_sR_ID As String
	
	Private m_bLocal As Boolean
	Private m_bFPSearchHit As Boolean
	
	Private m_bFingerLookup As Boolean
	Private m_bTraining As Boolean = False
	
	Private m_bFingerLookupEx As Boolean = False
	''' <summary>
	''' This count is stored separately from the two arrays below, and nothing here checks that it
	''' matches their lengths.
	''' </summary>
	Private m_iFingerLookupExCount As Integer = 0
	''' <summary>
	''' The field-name and value arrays start as Nothing and stay Nothing unless a caller assigns
	''' them.
	''' </summary>
	Private m_sFingerLookupExFields() As String
	Private m_sFingerLookupExValues() As String
	
	''' <summary>
	''' This length is kept apart from the byte array and is never checked against the array's
	''' actual size; the compare image pair below follows the same pattern.
	''' </summary>
	Private m_lFingerLookupExFrontImageLength As Long = 0
	Private m_oFingerLookupExFrontImageByteArray() As Byte
	
	Private m_bEnrollApp As Boolean = False
	''' <summary>
	''' Only Display writes this flag, and only in enroll mode; otherwise it keeps False or whatever
	''' the caller set.
	''' </summary>
	Private m_bOK As Boolean = False
	Private m_sSearchKey As String = String.Empty
	Private m_iNumHits As Integer = 0
		
	' 2.1.2 08/16/05
	Private m_lCompareImageLength As Long = 0
	Private m_oCompareImageByteArray() As Byte
	
	' 2.1.6 03/02/06
	Private m_bShowVerifyResponse As Boolean
	
	' 2.2.5 08/17/06
	Private m_cPalmFields As Collection = Nothing
	''' <summary>
	''' The fingerprint-field settings are passed to the form as they are; this class does not read
	''' them itself.
	''' </summary>
	Private m_bFingerprintCaptureFieldsDefined As Boolean
	Private m_oFingerprintImageField As clsPalmField = Nothing

	''' <summary>
	''' Setting every string to "" here means the form receives empty strings, not Nothing, for any
	''' string property the caller leaves unset. The arrays, the collection and the palm field are
	''' not touched, so they stay Nothing. ShowVerifyResponse is the one flag that defaults to True.
	''' </summary>
	Public Sub New()
		m_sCommURL = ""
		m_sSQLServer = ""
		m_sDSN = ""
		m_sDBUserName = ""
		m_sDBPassword = ""
		m_sSite = ""
		m_sSI_ID = ""
		m_sUserName = ""
		m_sPassword = ""
		m_sTop_D_ID = ""
		m_sParent_D_ID = ""
		m_sD_ID = ""
		m_sTop_R_ID = ""
		m_sParent_R_ID = ""
		m_sR_ID = ""
		m_bLocal = False
		m_bFPSearchHit = False
		m_bFingerLookup = False
		m_bFingerLookupEx = False
		m_bTraining = False
		m_bShowVerifyResponse = True
	End Sub

#Region "Properties"
	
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
	
	' 2.1.3 10/2/05
	Public Property Top_R_ID() As String
		Get
			Top_R_ID = m_sTop_R_ID
		End Get
		Set(ByVal Value As String)
			m_sTop_R_ID = Value
		End Set
	End Property
	
	' 2.1.3 10/2/05
	Public Property Parent_R_ID() As String
		Get
			Parent_R_ID = m_sParent_R_ID
		End Get
		Set(ByVal Value As String)
			m_sParent_R_ID = Value
		End Set
	End Property
	
	' 2.1.3 10/2/05
	Public Property R_ID() As String
		Get
			R_ID = m_sR_ID
		End Get
		Set(ByVal Value As String)
			m_sR_ID = Value
		End Set
	End Property
	
	' 2.2.5 08/17/06
	Public Property PalmFields() As Collection
		Get
			' This returns the stored Collection reference itself, so changes made through it also
			' reach the form that receives it.
			PalmFields = m_cPalmFields
		End Get
		Set(ByVal Value As Collection)
			m_cPalmFields = Value
		End Set
	End Property
	
	' 2.2.5 08/17/06
	Public Property FingerprintCaptureFieldsDefined() As Boolean
		Get
			FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
		End Get
		Set(ByVal Value As Boolean)
			m_bFingerprintCaptureFieldsDefined = Value
		End Set
	End Property
	
	' 2.2.5 08/17/06
	Public Property FingerprintImageField() As clsPalmField
		Get
			FingerprintImageField = m_oFingerprintImageField
		End Get
		Set(ByVal Value As clsPalmField)
			m_oFingerprintImageField = Value
		End Set
	End Property
	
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
	
	' 2.1.6 03/02/06
	Public Property ShowVerifyResponse() As Boolean
		Get
			ShowVerifyResponse = m_bShowVerifyResponse
		End Get
		Set(ByVal Value As Boolean)
			m_bShowVerifyResponse = Value
		End Set
	End Property
	
	Public Property FingerLookupExCount() As Integer
		Get
			FingerLookupExCount = m_iFingerLookupExCount
		End Get
		Set(ByVal Value As Integer)
			m_iFingerLookupExCount = Value
		End Set
	End Property
	
	''' <summary>
	''' Assigning an array stores only a reference. Later changes to the caller's array are
	''' therefore visible here and to the form after Display copies it.
	''' </summary>
	Public Property FingerLookupExFields() As String()
		Get
			FingerLookupExFields = m_sFingerLookupExFields
		End Get
		Set(ByVal Value As String())
			m_sFingerLookupExFields = Value
		End Set
	End Property
	
	Public Property FingerLookupExValues() As String()
		Get
			FingerLookupExValues = m_sFingerLookupExValues
		End Get
		Set(ByVal Value As String())
			m_sFingerLookupExValues = Value
		End Set
	End Property
	
	Public Property FingerLookupExFrontImageLength() As Long
		Get
			FingerLookupExFrontImageLength = m_lFingerLookupExFrontImageLength
		End Get
		Set(ByVal Value As Long)
			m_lFingerLookupExFrontImageLength = Value
		End Set
	End Property
	
	''' <summary>
	''' The byte array is shared by reference in the same way. Its companion length property must be
	''' set separately to match.
	''' </summary>
	Public Property FingerLookupExFrontImageByteArray() As Byte()
		Get
			FingerLookupExFrontImageByteArray = m_oFingerLookupExFrontImageByteArray
		End Get
		Set(ByVal Value As Byte())
			m_oFingerLookupExFrontImageByteArray = Value
		End Set
	End Property
	
	' 2.1.2 08/16/05
	Public Property CompareImageLength() As Long
		Get
			CompareImageLength = m_lCompareImageLength
		End Get
		Set(ByVal Value As Long)
			m_lCompareImageLength = Value
		End Set
	End Property
	
	' 2.1.2 08/16/05
	Public Property CompareImageByteArray() As Byte()
		Get
			CompareImageByteArray = m_oCompareImageByteArray
		End Get
		Set(ByVal Value As Byte())
			m_oCompareImageByteArray = Value
		End Set
	End Property
	
	' 2.2.9 03/26/07
	Public Property EnrollApp() As Boolean
		Get
			EnrollApp = m_bEnrollApp
		End Get
		Set(ByVal Value As Boolean)
			m_bEnrollApp = Value
		End Set
	End Property
	
	' 2.2.9 03/26/07
	Public Property OK() As Boolean
		Get
			OK = m_bOK
		End Get
		Set(ByVal Value As Boolean)
			m_bOK = Value
		End Set
	End Property
	
	' 2.2.9 03/26/07
	Public Property SearchKey() As String
		Get
			SearchKey = m_sSearchKey
		End Get
		Set(ByVal Value As String)
			m_sSearchKey = Value
		End Set
	End Property
	
	' 2.2.9 03/26/07
	Public Property NumHits() As Integer
		Get
			NumHits = m_iNumHits
		End Get
		Set(ByVal Value As Integer)
			m_iNumHits = Value
		End Set
	End Property

#End Region
	
	Public Sub Display()
		
		' A fresh form is created on every call, so no state on the form carries over from one
		' Display to the next.
		Dim oCaptureForm As New frmCapture
		
		With oCaptureForm
			
			' Copy the properties into the form.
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
			
			' The collection and palm-field object are passed as references, so the form works on
			' the same instances the caller holds.
			.PalmFields = m_cPalmFields ' 2.2.5 08/17/06
			.FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined ' 2.2.5 08/17/06
			.FingerprintImageField = m_oFingerprintImageField ' 2.2.5 08/17/06
			
			.Local = m_bLocal
			.FPSearchHit = m_bFPSearchHit
			.FingerLookup = m_bFingerLookup
			' Each flag is copied as a snapshot; changing a property on this object after Display
			' starts does not reach the form.
			.FingerLookupEx = m_bFingerLookupEx ' 2.1.5 12/21/05
			.Training = m_bTraining
			
			.ShowVerifyResponse = m_bShowVerifyResponse ' 2.1.6 03/02/06
			
			.FingerLookupExCount = m_iFingerLookupExCount ' 2.1.5 12/21/05
			.FingerLookupExFields = m_sFingerLookupExFields ' 2.1.5 12/21/05
			.FingerLookupExValues = m_sFingerLookupExValues ' 2.1.5 12/21/05
			' The image length and bytes are handed over without any check that they agree.
			.FingerLookupExFrontImageLength = m_lFingerLookupExFrontImageLength
			.FingerLookupExFrontImageByteArray = m_oFingerLookupExFrontImageByteArray
			
			.CompareImageLength = m_lCompareImageLength ' 2.1.2 08/16/05
			.CompareImageByteArray = m_oCompareImageByteArray ' 2.1.2 08/16/05
			
			' 2.2.9 03/26/07
			.EnrollApp = m_bEnrollApp
			' SearchKey and NumHits are passed in together with EnrollApp.
			.SearchKey = m_sSearchKey
			.NumHits = m_iNumHits
			
			' Display the form.
			.Display()
			
			' Results are read back only in enroll mode. With EnrollApp False, OK and the values
			' array keep their previous contents.
			If m_bEnrollApp Then
				
				m_bOK = .OK
				' This replaces the stored reference with the form's array. FingerLookupExFields
				' and FingerLookupExCount keep the values the caller set, even if the form's array
				' now has a different length.
				m_sFingerLookupExValues = .FingerLookupExValues
				
			End If
			
		End With
		
		' Clearing this local drops the method's only reference to the form; the results needed
		' were already copied above.
		oCaptureForm = Nothing
		
	End Sub

End Class
