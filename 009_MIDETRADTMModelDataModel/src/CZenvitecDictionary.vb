Option Explicit

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog
Imports IXRIRIO.TurboDataSet

Imports MIDETRA.DTM.FW.Versions
Imports System.Collections.Generic

''' <summary>
''' class for handling language data of a Dictionary
''' references CLanguageTables for Model part and Application part
''' </summary>
Public Class CZenvitecDictionary
    Inherits LANTAVIA.Libraries.Core.CLanguageTable


#Region "Datamembers"

    Private m_ModelLangTable As CZenvitecLanguageTable = Nothing
    Private m_AppLangTable As CZenvitecLanguageTable = Nothing
    Protected m_EventLog As IEventLog = Nothing
#End Region


#Region "Properties"

    ''' <summary>
    ''' Model rows and application rows share one index space, model rows first. With 10 model
    ''' rows, application row 3 is position 13.
    ''' </summary>
    Protected Overrides Function FindKey(ByVal szKey As String) As Integer
        Dim nPos As Integer = m_ModelLangTable.FindKey(szKey)
        If nPos <> -1 Then Return nPos

        ' Without an application table, a model miss ends the search with -1.
        If m_AppLangTable Is Nothing Then Return nPos

        nPos = m_AppLangTable.FindKey(szKey)
        If nPos <> -1 Then Return nPos + m_ModelLangTable.RowCount
        Return -1
    End Function

    Protected Overrides Function GetItem(ByVal anPos As Integer) As String
        ' Positions outside 0..Count-1 give an empty string, not an exception.
        If anPos < 0 OrElse anPos >= Me.Count Then Return String.Empty
        If anPos < m_ModelLangTable.RowCount Then Return m_ModelLangTable.GetName(anPos)
        Return m_AppLangTable.GetName(anPos - m_ModelLangTable.RowCount)
    End Function

    Protected Overrides Function GetKey(ByVal anPos As Integer) As String
        If anPos < 0 OrElse anPos >= Me.Count Then Return String.Empty
        If anPos < m_ModelLangTable.RowCount Then Return m_ModelLangTable.GetKey(anPos)
        Return m_AppLangTable.GetKey(anPos - m_ModelLangTable.RowCount)
    End Function

    ''' <summary>
    ''' A table that is not yet created adds zero, so Count is 0 before Open.
    ''' </summary>
    Protected Overrides ReadOnly Property Count() As Integer
        Get
            Dim nCount As Integer = 0
            If m_ModelLangTable IsNot Nothing Then nCount = m_ModelLangTable.RowCount
            If m_AppLangTable IsNot Nothing Then nCount += m_AppLangTable.RowCount
            Return nCount
        End Get
    End Property

#End Region

#Region "Public functions"

    ''' <summary>
    ''' Opens both model language- and application language table
    ''' </summary>
    ''' <param name="aLangDesc">contains information about src-database as well as about model- and application language file</param>
    ''' <returns></returns>
    Public Overrides Function Open(ByVal aLangDesc As LANTAVIA.Libraries.Core.CLanguageDesc) As Boolean
        ' The model table is created here even when it is not opened.
        Dim lDictDesc As CDictionaryDesc = aLangDesc

        If m_ModelLangTable Is Nothing Then m_ModelLangTable = New CZenvitecLanguageTable

        Dim lDatabase As CZenvitecDatabase = lDictDesc.Database
        Dim sModelTableName As String = lDictDesc.GetTableId(0)

        Dim szLang As String = lDictDesc.LanguageId
        Dim bOK As Boolean = True

        ' For the language "IVL" no language data is read and the model result stays True.
        If szLang <> "IVL" Then
            bOK = m_ModelLangTable.Open(lDatabase, sModelTableName, szLang)
        End If

        m_EventLog = lDatabase.EventLog

        ' An empty second table id means there is no application language, and only the model
        ' result counts.
        Dim sSrcTable As String = aLangDesc.GetTableId(1)
        ' no application language available -> return open state
        If sSrcTable = String.Empty Then Return bOK

        If m_AppLangTable Is Nothing Then m_AppLangTable = New CZenvitecLanguageTable

        ' read application language data from database
        ' only load language for current language
        If szLang <> "IVL" Then
            ' And, not AndAlso, so the application table is opened even after the model table
            ' failed. The result is False if either failed.
            bOK = bOK And m_AppLangTable.Open(lDatabase, sSrcTable, szLang)
        End If

        Return bOK
    End Function

    Public Overrides ReadOnly Property LanguageId() As String
        Get
            ' Empty unless the model table exists, whose id is returned.
            If m_ModelLangTable Is Nothing Then Return String.Empty
            Return m_ModelLangTable.LanguageID
        End Get
    End Property

    ''' <summary>
    ''' returns string for given key without clarification of language or string
    ''' </summary>
    ''' <param name="astrKey"></param>
    ''' <returns></returns>
    Public Overrides Function GetText(ByVal astrKey As String) As String
        Return m_ModelLangTable.GetRefName(astrKey)
    End Function

    ''' <summary>
    ''' returns string for given key clarified by language or string
    ''' </summary>
    ''' <param name="astrSource"></param>
    ''' <param name="astrKey"></param>
    ''' <returns></returns>
    Public Overrides Function GetText(ByVal astrSource As String, ByVal astrKey As String) As String
        ' "_LANGUAGE" reads the model table and "_STRING" reads the application table. Any
        ' other source, or "_STRING" with no application table, goes to InvalidKey.
        If astrSource = "_LANGUAGE" Then
            Return m_ModelLangTable.GetRefName(astrKey)
        ElseIf astrSource = "_STRING" AndAlso m_AppLangTable IsNot Nothing Then
            Return m_AppLangTable.GetRefName(astrKey)
        Else
            Return CZenvitecLanguageTable.InvalidKey(m_EventLog, astrKey)
        End If
    End Function

    Public Overrides Function GetTextFromFirst(ByVal astrKey As String) As String
        ' The model table is searched by its "ID" column first, and the application table is
        ' used only on a miss.
        Dim nPosition As Integer = m_ModelLangTable.Find("ID", astrKey, 0)
        If nPosition <> -1 Then Return m_ModelLangTable.GetItemString(nPosition, "Name")
        If m_AppLangTable Is Nothing Then Return CZenvitecLanguageTable.InvalidKey(m_EventLog, astrKey)
        Return m_AppLangTable.GetRefName(astrKey)
    End Function

#End Region


End Class 'CZenvitecDictionary
