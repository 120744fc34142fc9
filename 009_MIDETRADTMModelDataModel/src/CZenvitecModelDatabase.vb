' Wraps one CZenvitecDatabase file under a root path as a CModelDatabase, forwarding open state,
' name and table access to it. Open opens the wrapped database before the base open runs. Close
' also closes the DTMCommon database that GetCommonTable creates on first use. Common tables are
' looked up in DTMCommon first and then in the model's own database. The version range and the
' singleton parameter block name come from the database's version table, with fallbacks when it is
' missing.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase

Imports System.IO
Imports LANTAVIA.Libraries.EventLog


Public Class CZenvitecModelDatabase
    Inherits CModelDatabase

#Region "prefix"
    Private Const DTMCOMMON As String = "DTMCommon"
#End Region

#Region "members"
    Private m_strRootPath As String = String.Empty
    Private m_Database As CZenvitecDatabase = Nothing
    Private m_DictDesc As CDictionaryDesc = Nothing
    ''' <summary>
    ''' Created and opened on the first GetCommonTable call and released in Close; it stays set even
    ''' when its open fails.
    ''' </summary>
    Private m_CommonBase As CZenvitecDatabase = Nothing
    ''' <summary>
    ''' A stored tri-state exposed through IsUpDownloadDefined; nothing in this class reads it.
    ''' </summary>
    Private m_UseOrderColumns As New CTriState
    Protected m_EventLog As IEventLog = Nothing
#End Region

#Region "lifetime"
    ''' <summary>
    ''' The file path is astrFileName combined with astrRootPath, and the database is built with the
    ''' given version.
    ''' </summary>
    Public Sub New(ByVal astrRootPath As String, ByVal astrFileName As String, ByVal aVersion As CVersionDesc, ByVal aDictDesc As CDictionaryDesc, _
                   ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
        MyBase.New()
        m_strRootPath = astrRootPath
        m_EventLog = aEventLog
        m_Database = New CZenvitecDatabase(Path.Combine(m_strRootPath, astrFileName), aVersion, m_EventLog)
        m_DictDesc = aDictDesc
    End Sub

    ''' <summary>
    ''' Shares the root path and event log of aModelDatabase, so astrFileName is resolved in the
    ''' same directory; no version is passed here.
    ''' </summary>
    Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal aDictDesc As CDictionaryDesc)
        MyBase.New()
        m_strRootPath = aModelDatabase.m_strRootPath
        m_EventLog = aModelDatabase.m_EventLog
        m_Database = New CZenvitecDatabase(Path.Combine(m_strRootPath, astrFileName), m_EventLog)
        m_DictDesc = aDictDesc
    End Sub
#End Region

#Region "create, open, close, update"
    Protected Overrides Function CreateLanguageTable() As CLanguageTable
        Return New CZenvitecDictionary
    End Function

    ''' <summary>
    ''' Binds the shared dictionary description to this model's database on each call before
    ''' returning it; with no description, Nothing is returned.
    ''' </summary>
    Protected Overrides Function GetLanguageDesc() As CLanguageDesc
        If m_DictDesc Is Nothing Then Return Nothing
        m_DictDesc.Database = m_Database
        Return m_DictDesc
    End Function

    Public Property IsUpDownloadDefined() As CTriState
        Get
            Return m_UseOrderColumns
        End Get
        Set(ByVal value As CTriState)
            m_UseOrderColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Opens a new MAIN table on every read and reports False when it cannot be opened.
    ''' </summary>
    Public ReadOnly Property IsJitParse As Boolean
        Get
            Dim aMainTable As New CZenvitecMainTable
            If Not aMainTable.Open(m_Database) Then Return False
            Return aMainTable.IsJitParse
        End Get
    End Property

    Public ReadOnly Property Database As CZenvitecDatabase
        Get
            Return m_Database
        End Get
    End Property

    ''' <summary>
    ''' If the wrapped database fails to open, the base open is never attempted.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        If Not m_Database.Open() Then Return False
        Return MyBase.Open()
    End Function

    Public Overrides Sub Close()
        If Not m_CommonBase Is Nothing Then
            m_CommonBase.Close() : m_CommonBase = Nothing
        End If
        m_Database.Close()
    End Sub

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            Return m_Database.IsOpen
        End Get
    End Property
#End Region

#Region "name"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Database.Name
        End Get
    End Property
#End Region

#Region "tables"
    Public Overrides Function GetTable(ByVal astrTableName As String) As CDatabaseTable
        Dim aTable As New CZenvitecTable
        If aTable.Open(m_Database, astrTableName) Then Return aTable
        Return Nothing
    End Function

    ''' <summary>
    ''' The DTMCommon database is created relative to m_Database and opened once. When that open
    ''' fails, IsOpen keeps it from being used and the lookup falls through to the model's own
    ''' database.
    ''' </summary>
    Public Overrides Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable
        Dim aTable As New CZenvitecTable

        'first look in the common directory
        If m_CommonBase Is Nothing Then m_CommonBase = New CZenvitecDatabase(m_Database, DTMCOMMON) : m_CommonBase.Open()
        If m_CommonBase.IsOpen AndAlso aTable.Open(m_CommonBase, astrTableName) Then
            Return aTable
        End If
        If aTable.TryOpen(m_Database, astrTableName) Then Return aTable
        Return Nothing
    End Function
#End Region

#Region "Version range"
    ''' <summary>
    ''' Returns an empty CProcessRange when the database has no version table.
    ''' </summary>
    Public Overrides ReadOnly Property VersionRange() As CProcessRange
        Get
            Dim aVersionTable As CZenvitecVersionTable = m_Database.GetThisVersionTable
            If aVersionTable Is Nothing Then Return New CProcessRange
            Return aVersionTable.VersionRange
        End Get
    End Property
#End Region

#Region "_PARAMETER"
    ''' <summary>
    ''' Returns Nothing without a version table; otherwise it returns the table name whose main type
    ''' is "_PARAMETER".
    ''' </summary>
    Public ReadOnly Property SingletonBlockName() As String
        Get
            Dim aVersionTable As CZenvitecVersionTable = m_Database.GetThisVersionTable
            If aVersionTable Is Nothing Then Return Nothing
            Return aVersionTable.GetTableNameOfMainType("_PARAMETER")
        End Get
    End Property
#End Region

End Class
