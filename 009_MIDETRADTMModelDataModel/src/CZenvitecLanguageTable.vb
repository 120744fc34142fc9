' Reads a LANGUAGE table from a database file resolved through another database and keeps the
' language id it was opened for. Text references are strings starting with "$". IsTextRef strips
' that prefix to get a key, and GetRefName maps the key to the NAME of the row with that ID. When
' a key has no row, InvalidKey logs it and returns a "?"-prefixed placeholder.
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase

Public Class CZenvitecLanguageTable
    Inherits CZenvitecTable

    Public Const TEXTREF As String = "$"
    Private m_strLangId As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' For example, "$ Title" gives the key "Title" and True. "Title" is returned unchanged as the
    ''' key with False.
    ''' </summary>
    Public Overloads Shared Function IsTextRef(ByVal astrItem As String, ByRef astrKey As String) As Boolean
        If astrItem.StartsWith(CZenvitecLanguageTable.TEXTREF) = False Then
            astrKey = astrItem
            Return False
        End If
        astrKey = astrItem.Substring(CZenvitecLanguageTable.TEXTREF.Length).Trim
        Return True
    End Function

    ''' <summary>
    ''' Logs the key with its "$" prefix and returns, for example, "?Title" for "Title", so missing
    ''' texts stay visible.
    ''' </summary>
    Public Overloads Shared Function InvalidKey(ByVal aEventLog As IEventLog, ByVal astrKey As String) As String
        CTraceLog.TraceErrorCC(aEventLog, "language key {0} not found", CZenvitecLanguageTable.TEXTREF + astrKey)
        Return "?" + astrKey
    End Function

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrFileName As String, ByVal astrLanguageId As String) As Boolean
        ' Reopening with the same id is skipped only while the table is still open.
        If m_strLangId = astrLanguageId AndAlso IsOpen Then Return True
        Dim strLanguageId As String = m_strLangId
        ' The new id is set before opening. The previous id is restored only on the exception
        ' path; a False result from the base open returns with the new id kept.
        m_strLangId = astrLanguageId
        Try
            Dim aNewDb As CZenvitecDatabase = aDatabase.GetDatabaseFromThisLocation(astrFileName)
            Return MyBase.Open(aNewDb, CZenvitecTable.LANGUAGE)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        m_strLangId = strLanguageId
        Return False
    End Function

    Public Function FindKey(ByVal astrKey As String) As Integer
        Return Find(ID, astrKey, 0)
    End Function

    ''' <summary>
    ''' Falls back to InvalidKey when GetRefString reports no row with that ID.
    ''' </summary>
    Public Overloads Function GetRefName(ByVal astrKey As String) As String
        Dim strName As String = String.Empty
        If GetRefString(ID, CZenvitecTable.NAME, astrKey, strName) Then Return strName
        Return InvalidKey(m_EventLog, astrKey)
    End Function

    Public Overloads Function GetKey(ByVal anRow As Integer) As String
        Return GetID(anRow)
    End Function

    Public ReadOnly Property LanguageID() As String
        Get
            Return m_strLangId
        End Get
    End Property
End Class
