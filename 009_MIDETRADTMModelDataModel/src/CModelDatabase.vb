' Abstract base for a model database whose subclasses supply the storage, the tables and the
' language description, while this class owns the language table. Open loads the description's
' default language, and the public OpenLanguage loads a chosen language id; both go through the
' protected OpenLanguage. That method needs IsOpen to be true, opens the description for the id,
' fills the table from it and closes the description again. A database with no language
' description opens successfully and has no table.
Option Explicit On
Option Strict On

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.ProcessModel

Public MustInherit Class CModelDatabase
' ------------------------------------------------------------------------------------
' Data
' ------------------------------------------------------------------------------------
  Private m_LanguageTable As CLanguageTable = Nothing

' ------------------------------------------------------------------------------------
' Methods
' ------------------------------------------------------------------------------------
  Public Sub New()
  End Sub

#Region " Language Implementation "

  ' --------------------------------------------------------------------------------
  ' CreateLanguageTable / GetLanguageDesc 
  ' --------------------------------------------------------------------------------
  Protected MustOverride Function CreateLanguageTable() As CLanguageTable
  Protected MustOverride Function GetLanguageDesc() As CLanguageDesc

  ' --------------------------------------------------------------------------------
  ' OpenLanguage 
  ' --------------------------------------------------------------------------------
  Protected Function OpenLanguage(ByVal aLangDesc As CLanguageDesc, _
                                  ByVal astrLanguageId As String) As Boolean
    ' IsOpen is checked before any language work, so the subclass's storage must already report
    ' open or the language load fails.
    If Not Me.IsOpen OrElse aLangDesc Is Nothing Then
      Return False
    End If

    ' The table is created once and reused on later language switches; CreateLanguageTable is
    ' called again only if it returned Nothing.
    If m_LanguageTable Is Nothing Then
      m_LanguageTable = Me.CreateLanguageTable
    End If

    ' Open BasisDescription
    If Not aLangDesc.Open(astrLanguageId) Then
      ' When the description cannot open the id, the table is left as it was.
      Return False
    End If

    Dim bSuccess As Boolean = Me.m_LanguageTable.Open(aLangDesc)
    ' The description is closed whether or not the table opened, so it stays open only for this
    ' one load.
    aLangDesc.Close()
    Return bSuccess
  End Function
  Public ReadOnly Property LanguageTable() As CLanguageTable
    Get
      Return Me.m_LanguageTable
    End Get
  End Property
  Public ReadOnly Property LanguageId() As String
    Get
      ' Before any language table exists, the id is an empty string rather than Nothing.
      If m_LanguageTable Is Nothing Then Return String.Empty
      Return m_LanguageTable.LanguageId
    End Get
  End Property
#End Region

  Public MustOverride ReadOnly Property IsOpen() As Boolean
  Public MustOverride ReadOnly Property Name() As String
  Public MustOverride Function GetTable(ByVal astrTableName As String) As CDatabaseTable
  Public MustOverride Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable
  Public MustOverride ReadOnly Property VersionRange() As CProcessRange

  Public Overridable Function Open() As Boolean
    Dim LangDesc As CLanguageDesc = Me.GetLanguageDesc
    ' Having no description counts as success, so a database without languages still opens.
    If LangDesc Is Nothing Then Return True

    ' Open Language (Default)
    Return Me.OpenLanguage(LangDesc, LangDesc.DefaultLanguageId)
  End Function

  Public Overridable Sub Close()
  End Sub

  Public Overridable Function OpenLanguage(ByVal astrLanguageId As String) As Boolean
    Dim LangDesc As CLanguageDesc = Me.GetLanguageDesc
    ' Unlike Open, a Nothing description here gives False, because the protected overload rejects
    ' it.
    Return Me.OpenLanguage(LangDesc, astrLanguageId)
  End Function

End Class
