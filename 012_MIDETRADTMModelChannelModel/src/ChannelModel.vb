' Defines the abstract channel layer and its Zenvitec implementation. A channel base opens a
' channel database and hands out module tables. A channel module's Create reads three of these
' tables (BMCP defaults, module codes, module defaults) into keyed entry lists, using factory
' methods that subclasses supply. The Zenvitec classes wrap a model database, and Init collects
' its language dependences so that SetLanguage can later push a language table to each of them.
' The channel base must be open before Create or Init is called, and SetLanguage returns False
' until Init has succeeded.
Option Explicit On 
Option Strict On

Imports System
Imports System.Collections

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.Core

Imports MIDETRA.DTM.Model.DataModel

' Interface needs to be observed: multiple protocols


'=============================================================================================================================

' Channel database
Public MustInherit Class CZenvitecChannelBase
  Inherits CChannelBase

  ''' <summary>
  ''' Assigned once in the constructor; Open, Close, IsOpen, Name and the language members all
  ''' forward to it, so the channel's state is the state of this model database.
  ''' </summary>
  Protected m_ModelDatabase As CZenvitecModelDatabase = Nothing

  ''' <summary>
  ''' Derives the database name from the file name and builds a dictionary description in the parent
  ''' database's language. It then wraps a new model database around the parent database and file.
  ''' aDatabase is dereferenced before anything else, so passing Nothing throws a
  ''' NullReferenceException.
  ''' </summary>
  Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)

    ' The base constructor call has to come first in a VB constructor, which is why the event log
    ' is read straight off aDatabase here.
    MyBase.New(astrProtocol, aDatabase.Database.EventLog)

    Dim strDatabaseName As String = CZenvitecDatabase.GetDatabaseNameFromFileName(astrFileName)
    Dim dictDesc As New CDictionaryDesc(strDatabaseName, aDatabase.LanguageId)
    m_ModelDatabase = New CZenvitecModelDatabase(aDatabase, astrFileName, dictDesc)
  End Sub

  ' ----------------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property ModelDatabase() As CZenvitecModelDatabase
  ' Modell database of this channel
    Get
      Return m_ModelDatabase
    End Get
  End Property

  ' ----------------------------------------------------------------------------------------------------------------------------
  Public Overridable Function OpenLanguage(ByVal astrLanguageId As String) As Boolean
  ' Open a language of the model database
    Return m_ModelDatabase.OpenLanguage(astrLanguageId)
  End Function

  ' ----------------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property LanguageTable() As CLanguageTable
  ' Language table of the modell database
    Get
      Return m_ModelDatabase.LanguageTable
    End Get
  End Property

  ' ====================================================================================================================
  Public Overrides Sub Close()
    ' Open, Close, IsOpen and Name delegate directly to the model database, so the IsOpen checks
    ' in CChannelModule.Create and Init see the model database's open state.
    m_ModelDatabase.Close()
  End Sub

  ' ====================================================================================================================
  Public Overrides Function Open() As Boolean
    Return m_ModelDatabase.Open()
  End Function

  ' ====================================================================================================================
  Public Overrides ReadOnly Property IsOpen() As Boolean
    Get
      Return m_ModelDatabase.IsOpen
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As String
    Get
      Return m_ModelDatabase.Name
    End Get
  End Property

End Class

'=============================================================================================================================
' Channel module table
Public MustInherit Class CModuleTable

  ''' <summary>
  ''' Callers are expected to Open a table before using Count, GetPrimaryId or GetModuleItem, which
  ''' address rows by anIndex.
  ''' </summary>
  Public MustOverride ReadOnly Property ChannelBase() As CChannelBase
  Public MustOverride Function Open() As Boolean
  Public MustOverride Sub Close()

  Public MustOverride ReadOnly Property Count() As Integer
  Public MustOverride Function GetPrimaryId(ByVal anIndex As Integer) As String
  Public MustOverride Function GetModuleItem(ByVal anIndex As Integer, ByVal aColumn As String) As String

  Protected Sub New()
  End Sub
End Class

'=============================================================================================================================
Public MustInherit Class CModuleEntry

  ''' <summary>
  ''' Key of the entry; Name returns it too unless a subclass overrides Name.
  ''' </summary>
  Protected m_ID As String

  ''' <summary>
  ''' A subclass fills the entry from row anIndex of aModuleTable and reports success.
  ''' </summary>
  Public MustOverride Function Init(ByVal aModuleTable As CModuleTable, ByVal anIndex As Integer) As Boolean

  Protected Sub New(ByVal aID As String)
    m_ID = aID
  End Sub

  ''' <summary>
  ''' The default is Nothing, meaning the entry has no sub-entries; subclasses with nested entries
  ''' override it.
  ''' </summary>
  Public Overridable ReadOnly Property Children() As CEntryList
    Get
      Return Nothing
    End Get
  End Property

  Public Overridable ReadOnly Property ID() As String
    Get
      Return m_ID
    End Get
  End Property

  Public Overridable ReadOnly Property Name() As String
    Get
      Return m_ID
    End Get
  End Property
End Class

' ================================================================================================================
Public Class CEntryList
  Inherits SortedList

  ''' <summary>
  ''' When True, every key is converted to Integer before it reaches SortedList, so keys sort
  ''' numerically. For example, "2" and "10" order as 2, 10 rather than "10", "2" as strings. A key
  ''' that cannot be converted, such as "abc", raises InvalidCastException.
  ''' </summary>
  Private m_bSortNumeric As Boolean

  ' ----------------------------------------------------------------------------------------------------------------
  Public Sub New(ByVal abSortNumeric As Boolean)
    m_bSortNumeric = abSortNumeric
  End Sub

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Property Item(ByVal aKey As Object) As Object
    Get
      ' The same conversion as in Add keeps lookups consistent, because mixing String and Integer
      ' keys in one SortedList makes key comparisons fail.
      If (m_bSortNumeric) Then
        aKey = CType(aKey, Integer)
      End If
      Return MyBase.Item(aKey)
    End Get
    Set(ByVal Value As Object)
      ' Setting replaces the value of an existing key or adds a new one; the converted key decides
      ' which.
      If (m_bSortNumeric) Then
        aKey = CType(aKey, Integer)
      End If
      MyBase.Item(aKey) = Value
    End Set
  End Property

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Sub Add(ByVal aKey As Object, ByVal aValue As Object)
    ' SortedList.Add throws on a duplicate key. After conversion, "07" and "7" both become 7 and
    ' therefore count as duplicates.
    If (m_bSortNumeric) Then
      aKey = CType(aKey, Integer)
    End If
    MyBase.Add(aKey, aValue)
  End Sub

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Function Contains(ByVal aKey As Object) As Boolean
    ' Contains and ContainsKey behave alike on SortedList; both convert the key so a string lookup
    ' finds an Integer key.
    If (m_bSortNumeric) Then
      aKey = CType(aKey, Integer)
    End If
    Contains = MyBase.Contains(aKey)
  End Function

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Function ContainsKey(ByVal aKey As Object) As Boolean
    If (m_bSortNumeric) Then
      aKey = CType(aKey, Integer)
    End If
    ContainsKey = MyBase.ContainsKey(aKey)
  End Function

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Function IndexOfKey(ByVal aKey As Object) As Integer
    ' Returns -1 when the converted key is absent.
    If (m_bSortNumeric) Then
      aKey = CType(aKey, Integer)
    End If
    IndexOfKey = MyBase.IndexOfKey(aKey)
  End Function

  ' ----------------------------------------------------------------------------------------------------------------
  Public Overrides Sub Remove(ByVal aKey As Object)
    If (m_bSortNumeric) Then
      aKey = CType(aKey, Integer)
    End If
    MyBase.Remove(aKey)
  End Sub

  ' ----------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property SortNumeric() As Boolean
    Get
      Return m_bSortNumeric
    End Get
  End Property
End Class

' Channel module
Partial Public MustInherit Class CChannelModule
  Private m_strProtocol As String = String.Empty
  ''' <summary>
  ''' BMCP defaults and module codes keep their keys as given. Module defaults use numeric keys, so
  ''' they sort and match by integer value.
  ''' </summary>
  Protected m_BMCPDefaults As New CEntryList(False)
  Protected m_ModuleCodes As New CEntryList(False)
  Protected m_ModuleDefaults As New CEntryList(True)

  Protected m_EventLog As LANTAVIA.Libraries.EventLog.IEventLog = Nothing

  ''' <summary>
  ''' Create passes these factories as DCreateModuleEntry delegates, one per table, to build an
  ''' entry for each row ID.
  ''' </summary>
  Protected MustOverride Function CreateModuleCode(ByVal aID As String) As CModuleEntry
  Protected MustOverride Function CreateModuleDefault(ByVal aID As String) As CModuleEntry
  Protected MustOverride Function CreateBMCPDefault(ByVal aID As String) As CModuleEntry

  ' ------------------------------------------------------------------------------------------------------------------------------
  Protected Sub New(ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
    m_EventLog = aEventLog
  End Sub

  ' ------------------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property Protocol() As String
    Get
      Protocol = m_strProtocol
    End Get
  End Property

  ' ------------------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property BMCPDefaults() As CEntryList
    Get
      Return m_BMCPDefaults
    End Get
  End Property

  ' ------------------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property CfgDataCodes() As CEntryList
    Get
      Return m_ModuleCodes
    End Get
  End Property
  ' ------------------------------------------------------------------------------------------------------------------------------

  Public ReadOnly Property CfgDataDefaults() As CEntryList
    Get
      Return m_ModuleDefaults
    End Get
  End Property

#Region "Create"
  '*****************************************************************************************
  ' Initialisiert Datenaustauschtypen und Datenaustauschwerte
  '*****************************************************************************************
  Public Delegate Function DCreateModuleEntry(ByVal aID As String) As CModuleEntry

  ''' <summary>
  ''' Records the protocol, checks that the channel is open, then fills the BMCP defaults, module
  ''' codes and module defaults lists in that order. It stops at the first list that fails, and
  ''' lists filled before the failure keep their entries.
  ''' </summary>
  Public Overridable Function Create(ByVal aChannelBase As CChannelBase) As Boolean

    ' Assigned before the IsOpen check, so Protocol reflects this channel even when Create returns
    ' False.
    m_strProtocol = aChannelBase.Protocol

    CTraceLog.TraceCC(m_EventLog, "Parsing channel database from {0}", m_strProtocol)

    If Not (aChannelBase.IsOpen) Then
      CTraceLog.TraceErrorCC(m_EventLog, "channel database {0} is not opened", aChannelBase.Name)
      Return False
    End If

    ' Each table comes from the channel base and is handed, together with its target list and
    ' factory, to CreateModuleList; the string is a label for that list.
    Dim tblBMCPDefaults As CModuleTable = aChannelBase.CreateBMCPDefaultTable()
    If Not (CreateModuleList(tblBMCPDefaults, m_BMCPDefaults, AddressOf CreateBMCPDefault, "BMCP defaults")) Then
      CTraceLog.TraceErrorCC(m_EventLog, "Error creating BMCP defaults")
      Return False
    End If

    Dim tblModuleCodes As CModuleTable = aChannelBase.CreateModuleCodeTable()
    If Not (CreateModuleList(tblModuleCodes, m_ModuleCodes, AddressOf CreateModuleCode, "module codes")) Then
      CTraceLog.TraceErrorCC(m_EventLog, "Error creating module codes list")
      Return False
    End If

    Dim tblModuleDefaults As CModuleTable = aChannelBase.CreateModuleDefaultsTable()
    If Not (CreateModuleList(tblModuleDefaults, m_ModuleDefaults, AddressOf CreateModuleDefault, "module defaults")) Then
      CTraceLog.TraceErrorCC(m_EventLog, "Error creating module defaults list")
      Return False
    End If

    Return True
  End Function
#End Region

  ''' <summary>
  ''' The base version only checks that the channel is open; subclasses call it first and then add
  ''' their own setup.
  ''' </summary>
  Public Overridable Function Init(ByVal aChannelBase As CChannelBase) As Boolean

    If Not (aChannelBase.IsOpen) Then
      CTraceLog.TraceErrorCC(m_EventLog, "channel database {0} is not opened", aChannelBase.Name)
      Return False
    End If

    Return True
  End Function
End Class

' Channel database
Public MustInherit Class CChannelBase

  ''' <summary>
  ''' Both fields are fixed by the constructor and exposed read-only.
  ''' </summary>
  Private m_strProtocol As String = String.Empty
  Private m_EventLog As LANTAVIA.Libraries.EventLog.IEventLog = Nothing

  Public MustOverride Sub Close()
  Public MustOverride Function Open() As Boolean
  Public MustOverride ReadOnly Property IsOpen() As Boolean
  Public MustOverride ReadOnly Property Name() As String

  ''' <summary>
  ''' Subclasses build module tables, either by table name or for the three standard tables that
  ''' Create reads.
  ''' </summary>
  Public MustOverride Function CreateChannelTable(ByVal aTableName As String) As CModuleTable
  Public MustOverride Function CreateBMCPDefaultTable() As CModuleTable
  Public MustOverride Function CreateModuleCodeTable() As CModuleTable
  Public MustOverride Function CreateModuleDefaultsTable() As CModuleTable

  Protected Sub New(ByVal astrProtocol As String, ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
    m_strProtocol = astrProtocol
    m_EventLog = aEventLog
  End Sub

  ' ----------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property Protocol() As String
    Get
      Protocol = m_strProtocol
    End Get
  End Property

  Public ReadOnly Property EventLog() As LANTAVIA.Libraries.EventLog.IEventLog
    Get
      Return m_EventLog
    End Get
  End Property
End Class

' Impl for Zenvitec and saphir
'=============================================================================================================================
'=============================================================================================================================
Public MustInherit Class CZenvitecModuleTable
  Inherits CModuleTable

  ''' <summary>
  ''' m_Table stays Nothing until Open succeeds in creating it. Count, GetPrimaryId and
  ''' GetModuleItem dereference it, so they need Open to have been called first.
  ''' </summary>
  Protected m_ChannelBase As CZenvitecChannelBase = Nothing
  Protected m_Database As CZenvitecDatabase = Nothing
  Protected m_Table As CZenvitecTable = Nothing

  Protected Sub New(ByVal aChannelbase As CZenvitecChannelBase)
    m_ChannelBase = aChannelbase
    ' The database is taken from the channel's model database once, at construction, and Open uses
    ' it to locate TableName.
    m_Database = aChannelbase.ModelDatabase.Database
  End Sub

  Public Overrides ReadOnly Property ChannelBase() As CChannelBase
    Get
      Return m_ChannelBase
    End Get
  End Property

  ''' <summary>
  ''' Clearing the reference after closing makes a second Close a no-op.
  ''' </summary>
  Public Overrides Sub Close()
    If (m_Table IsNot Nothing) Then
      m_Table.Close()
      m_Table = Nothing
    End If
  End Sub

  Public MustOverride ReadOnly Property TableName() As String
  Public MustOverride ReadOnly Property PrimaryIDColumnName() As String

  ''' <summary>
  ''' Creates a new CZenvitecTable on each call and opens it on TableName; any exception is logged
  ''' and turned into a False return.
  ''' </summary>
  Public Overrides Function Open() As Boolean
    Try
      m_Table = New CZenvitecTable()
      Return m_Table.Open(m_Database, TableName)
    Catch exc As Exception
      CTraceLog.TraceErrorExceptionCC(m_Database.EventLog, exc)
    End Try
    Return False
  End Function

  Public Overrides ReadOnly Property Count() As Integer    ' without HeaderRow
    Get
      Return m_Table.RowCount
    End Get
  End Property

  ''' <summary>
  ''' Reads the row's value in the column named by PrimaryIDColumnName, the ID a subclass uses as
  ''' the entry key.
  ''' </summary>
  Public Overrides Function GetPrimaryId(ByVal anIndex As Integer) As String
    Return m_Table.GetItemString(anIndex, PrimaryIDColumnName)
  End Function

  Public Overrides Function GetModuleItem(ByVal anIndex As Integer, ByVal aColumn As String) As String
    Return m_Table.GetItemString(anIndex, aColumn)
  End Function
End Class

' ================================================================================================================
Public MustInherit Class CZenvitecChannelModule
  Inherits CChannelModule
  ''' <summary>
  ''' Stays Nothing until Init succeeds; it then holds the values of the parser's
  ''' language-dependence collection.
  ''' </summary>
  Private m_LangDependences As ICollection = Nothing

  ' ----------------------------------------------------------------------------------------------------------------
  Protected Sub New(ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
    MyBase.New(aEventLog)

  End Sub

  ' ----------------------------------------------------------------------------------------------------------------
  Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable) As Boolean
    ' Returns False when no language table is given or before a successful Init.
    If ((aLanguageTable Is Nothing) OrElse (m_LangDependences Is Nothing)) Then
      Return False
    End If

    Dim ienLangDepend As IEnumerator = m_LangDependences.GetEnumerator()
    ' Uses a non-short-circuit And, so every dependence is still updated after one fails, and the
    ' result is True only if all succeed. For example, results True, False, True give False with
    ' all three called. An empty collection gives True.
    SetLanguage = True
    While (ienLangDepend.MoveNext())
      Dim langDepend As CLangDepend = CType(ienLangDepend.Current, CLangDepend)
      SetLanguage = SetLanguage And langDepend.SetLanguage(aLanguageTable)
    End While
  End Function

  ' --------------------------------------------------------------------------------------------------------------
  Public Overrides Function Init(ByVal aChannelBase As CChannelBase) As Boolean
    Dim bOK As Boolean = False
    Try
      ' The base check rejects a channel that is not open before any cast or parsing.
      If Not (MyBase.Init(aChannelBase)) Then
        Return False
      End If

      ' A channel base that is not a CZenvitecChannelBase raises InvalidCastException here. The
      ' Catch below turns that into a False return.
      Dim zenvitecChannelBase As CZenvitecChannelBase = CType(aChannelBase, CZenvitecChannelBase)
      Dim zenvitecModelDatabase As CZenvitecModelDatabase = zenvitecChannelBase.ModelDatabase

      ' The parser reads the dependences from the model database; only its language dependences
      ' are kept for SetLanguage.
      Dim dependParser As New CZenvitecDependParser(zenvitecModelDatabase, m_EventLog)
      m_LangDependences = dependParser.Dependences.LangDependences.Values

      bOK = True
    Catch exc As Exception
      ' Any failure, including the cast or the parser, is logged and reported as False, which
      ' leaves m_LangDependences as it was before the call.
      CTraceLog.TraceErrorExceptionCC(m_EventLog, exc)
      bOK = False
    End Try
    Return bOK
  End Function
End Class
