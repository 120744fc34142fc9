' Describes language text tables for the language library. It keeps one or two table file names, a
' default language as a three-letter ISO code, and the language currently opened. Open sets the
' language and Close clears it. Each table id is the file name joined to the current language id
' with an underscore, and every table is read from the same table name. The LCID constructor turns
' a culture number into the ISO code, falling back to a fixed default.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog

''' <summary>
''' Spezialisation of LANTAVIA.Libraries.Core.CLanguageDesc for text tables used as dictionaries
''' </summary>
Public Class CDictionaryDesc
	Inherits CLanguageDesc

	Private Const DEFAULTLANGUAGE As String = "deu"
	Private m_strDefaulLanguageId As String = DEFAULTLANGUAGE
	Private m_strLanguageId As String = String.Empty

	Sub New(ByVal astrDeviceFile As String, ByVal astrAppFile As String, ByVal anLCID As Integer)
		MyBase.new()
		m_strTableFiles = New String() {astrDeviceFile, astrAppFile}
		' Two tables are described here: the device file first, then the application file.
		m_strDefaulLanguageId = LCIDToThreeLetterISO(anLCID)
	End Sub
	Sub New(ByVal astrLangFile As String, ByVal astrLanguageId As String)
		MyBase.new()
		m_strTableFiles = New String() {astrLangFile}
		m_strDefaulLanguageId = astrLanguageId
	End Sub
	''' <summary>
	''' CultureInfo throws for an LCID it does not know; the warning is logged and the built-in
	''' default code is returned instead.
	''' </summary>
	Overloads Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
		Try
			Dim alocCulture As New System.Globalization.CultureInfo(anLCID)
			Return (alocCulture.ThreeLetterISOLanguageName)
		Catch expException As Exception
			Dim strLog As String = String.Format("ThreeLetterISO for LCID {0} not found using '{1}' instead", anLCID, DEFAULTLANGUAGE)
			CTraceLog.TraceWarning(strLog)
		End Try
		Return (DEFAULTLANGUAGE)
	End Function

	Private m_Database As CZenvitecDatabase = Nothing
	Public Property Database() As CZenvitecDatabase
		Get
			Return m_Database
		End Get
		Set(ByVal Value As CZenvitecDatabase)
			m_Database = Value
		End Set
	End Property

#Region "Override implementation for LANTAVIA...CLanguageDesc"
	Public Overrides ReadOnly Property DefaultLanguageId() As String
		Get
			Return m_strDefaulLanguageId
		End Get
	End Property

	Public Overrides ReadOnly Property LanguageId() As String
		Get
			Return m_strLanguageId
		End Get
	End Property

	Private m_strTableFiles As String() = Nothing
	Public Overrides ReadOnly Property TableCount() As Integer
		Get
			Return m_strTableFiles.Length
		End Get
	End Property
	Public Overrides Function GetTableId(ByVal anIndex As Integer) As String
		If (anIndex >= m_strTableFiles.Length) Then
			Return (String.Empty)
		End If
		' Example: file dev opened with language eng gives dev_eng; after Close the suffix is
		' empty, giving dev_.
		Return (m_strTableFiles(anIndex) + "_" + m_strLanguageId)
	End Function
	Public Overrides Function GetTableName(ByVal anIndex As Integer) As String
		If anIndex >= m_strTableFiles.Length Then
			Return String.Empty
		End If
		' Every valid index maps to the same table name; only the table id tells the files apart.
		Return "_LANGUAGE"
	End Function
	''' <summary>
	''' The language id is stored even when empty, but only a non-empty id reports success.
	''' </summary>
	Public Overrides Function Open(ByVal astrLanguageId As String) As Boolean
		m_strLanguageId = astrLanguageId
		Return (astrLanguageId <> String.Empty)
	End Function
	Public Overrides Sub Close()
		m_strLanguageId = String.Empty
	End Sub
#End Region
End Class
