#Region "imports"

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

#End Region

''' <summary>
''' The commands table of a communication database: one row per command with its ID, Details
''' (a CMD_ parameter table or a single server key), CmdType, ReadPriority, WritePriority and
''' ResponseCodes (the name of a response code table). The protocol's subclass reads the address
''' columns. Select gives a table of the same class over one row, whose properties read that row.
''' </summary>
Public MustInherit Class CZenvitecCommandTable
    Inherits CCommandTable

    Public Const COMMANDS As String = "_COMMAND"

    Private Const DETAILS_COL As String = "Details"
    Private Const CMDTYPE_COL As String = "CmdType"
    Private Const READPRIORITY_COL As String = "ReadPriority"
    Private Const WRITEPRIORITY_COL As String = "WritePriority"
    Private Const RESPONSECODES_COL As String = "ResponseCodes"

    Protected m_Database As CZenvitecDatabase = Nothing
    Protected m_CommandsTable As CZenvitecTable = Nothing

    Public Sub New(ByVal aDatabase As CZenvitecDatabase)
        m_Database = aDatabase
    End Sub

    Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)
        m_Database = aDatabase
        m_CommandsTable = aTable
    End Sub

    Protected MustOverride Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable) As CZenvitecCommandTable

    Public Shared Function TypeToString(ByVal aType As CCommand.eType) As String
        Return CCommand.ToTypeString(aType)
    End Function

    Private Shared Function StringToType(ByVal astrType As String) As CCommand.eType
        For Each aType As CCommand.eType In New CCommand.eType() {CCommand.eType.ctRead, CCommand.eType.ctWrite, CCommand.eType.ctReadWrite}
            If String.Compare(astrType.Trim, CCommand.ToTypeString(aType), True) = 0 Then Return aType
        Next
        Return CCommand.eType.ctUndefined
    End Function

    Private Function GetPriority(ByVal astrColumn As String) As Integer
        Dim nPriority As Integer
        If Integer.TryParse(m_CommandsTable.GetItemString(0, astrColumn), nPriority) Then Return nPriority
        Return CCommand.MINPRIORITY
    End Function

    Public Overrides Function Open() As Boolean
        If m_CommandsTable IsNot Nothing AndAlso m_CommandsTable.IsOpen Then Return True
        m_CommandsTable = New CZenvitecTable()
        Return m_CommandsTable.Open(m_Database, COMMANDS)
    End Function

    Public Overrides Sub Close()
        If m_CommandsTable IsNot Nothing Then m_CommandsTable.Close()
    End Sub

    Public Overrides ReadOnly Property CommandCount() As Integer
        Get
            If m_CommandsTable Is Nothing Then Return 0
            Return m_CommandsTable.RowCount
        End Get
    End Property

    Public Overrides Function GetCommandId(ByVal anIndex As Integer) As String
        Return m_CommandsTable.GetID(anIndex)
    End Function

    ''' <summary>
    ''' The row of the command with this ID as a table of its own, or Nothing.
    ''' </summary>
    Public Function [Select](ByVal astrId As String) As CZenvitecCommandTable
        If m_CommandsTable Is Nothing Then Return Nothing
        Dim nRow As Integer = m_CommandsTable.Find(CZenvitecTable.ID, astrId, 0)
        If nRow = -1 Then Return Nothing
        Return Create(m_Database, m_CommandsTable.Select(New Integer() {nRow}))
    End Function

    ''' <summary>
    ''' Adds a command row and returns its new ID, or an empty string.
    ''' </summary>
    Public Overridable Function Add(ByVal astrName As String, ByVal aType As CCommand.eType) As String
        Dim strId As String = CZenvitecTable.GetUniqueID(m_CommandsTable)
        If strId = String.Empty Then Return String.Empty
        If m_CommandsTable.AddRow(New String() {CZenvitecTable.ID, DETAILS_COL, CMDTYPE_COL}, _
                                  New String() {strId, astrName, TypeToString(aType)}) Then
            Return strId
        End If
        Return String.Empty
    End Function

    Public Overridable ReadOnly Property Address() As CCommandAddress
        Get
            Return New CCommandAddress
        End Get
    End Property

    Public ReadOnly Property CommandType() As CCommand.eType
        Get
            Return StringToType(m_CommandsTable.GetItemString(0, CMDTYPE_COL))
        End Get
    End Property

    Public ReadOnly Property ReadPriority() As Integer
        Get
            Return GetPriority(READPRIORITY_COL)
        End Get
    End Property

    Public ReadOnly Property WritePriority() As Integer
        Get
            Return GetPriority(WRITEPRIORITY_COL)
        End Get
    End Property

    Public ReadOnly Property ResponseCodes() As String
        Get
            Return m_CommandsTable.GetItemString(0, RESPONSECODES_COL)
        End Get
    End Property

    Public ReadOnly Property Details() As String
        Get
            Return m_CommandsTable.GetItemString(0, DETAILS_COL)
        End Get
    End Property

End Class

''' <summary>
''' The parameter type table of a communication database: ID (a server key) and Type (a type
''' name that CZenvitecCommandDesc.Parse reads).
''' </summary>
Public Class CZenvitecParamTypeTable
    Inherits CZenvitecTable

    Public Const PARAMTYPE As String = "_PARAMTYPE"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.Open(aDatabase, PARAMTYPE)
    End Function

    Public Function GetTypeOfID(ByVal astrKey As String) As String
        Dim strType As String = String.Empty
        GetRefString(ID, TYPE, astrKey, strType)
        Return strType
    End Function

End Class

''' <summary>
''' Response codes of a command, read from the table the command names. A text that starts with
''' $ is a key of the communication database's dictionary.
''' </summary>
Public Class CZenvitecCommandRespCodes
    Inherits CCommandRespCodes

    Private m_LanguageTable As CLanguageTable = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
        m_LanguageTable = aLanguageTable
    End Sub

    Protected Overrides Function GetText(ByVal anIndex As Integer, ByVal anRespCodes() As Byte) As String
        Dim strText As String = MyBase.GetText(anIndex, anRespCodes)
        Dim strKey As String = String.Empty
        If m_LanguageTable IsNot Nothing AndAlso CZenvitecLanguageTable.IsTextRef(strText, strKey) Then
            Return m_LanguageTable.GetText(strKey)
        End If
        Return strText
    End Function

End Class

''' <summary>
''' A communication database file beside the model database, opened as a model database of its
''' own with its own dictionary. The protocol's subclass gives the command table and descriptor.
''' </summary>
Public MustInherit Class CZenvitecCommunicationBase
    Inherits CCommunicationBase

    ' Columns of a response code table: Code holds one range per response byte, separated by
    ' semicolons ("16..31" or a single value), Class one of the CResponseCode class names.
    Private Const RESPCODE As String = "Code"
    Private Const RESPCLASS As String = "Class"
    Private Const RESPTEXT As String = "Text"

    Protected m_ModelDatabase As CZenvitecModelDatabase = Nothing
    Private m_strProtocol As String = String.Empty
    Private m_ResponseCodes As New Hashtable

    Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)
        MyBase.New()
        m_strProtocol = astrProtocol
        Dim strDatabaseName As String = CZenvitecDatabase.GetDatabaseNameFromFileName(astrFileName)
        Dim dictDesc As New CDictionaryDesc(strDatabaseName, aDatabase.LanguageId)
        m_ModelDatabase = New CZenvitecModelDatabase(aDatabase, astrFileName, dictDesc)
    End Sub

    Public ReadOnly Property ModelDatabase() As CZenvitecModelDatabase
        Get
            Return m_ModelDatabase
        End Get
    End Property

    Public Overridable Function OpenLanguage(ByVal astrLanguageId As String) As Boolean
        Return m_ModelDatabase.OpenLanguage(astrLanguageId)
    End Function

    Public ReadOnly Property LanguageTable() As CLanguageTable
        Get
            Return m_ModelDatabase.LanguageTable
        End Get
    End Property

    Public Overrides Function Open() As Boolean
        Return m_ModelDatabase.Open()
    End Function

    Public Overrides Sub Close()
        m_ResponseCodes.Clear()
        m_ModelDatabase.Close()
    End Sub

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

    Public Overrides ReadOnly Property Protocol() As String
        Get
            Return m_strProtocol
        End Get
    End Property

    Public Overrides ReadOnly Property EventLog() As IEventLog
        Get
            Return m_ModelDatabase.Database.EventLog
        End Get
    End Property

    ''' <summary>
    ''' Reads a response code table once; the commands naming the same table share it. Nothing
    ''' when the name is empty or the table is missing.
    ''' </summary>
    Public Overrides Function CreateResponseCodes(ByVal astrName As String) As CCommandRespCodes
        If astrName = String.Empty Then Return Nothing
        If m_ResponseCodes.ContainsKey(astrName) Then Return CType(m_ResponseCodes(astrName), CCommandRespCodes)

        Dim aTable As New CZenvitecTable
        If Not aTable.Open(m_ModelDatabase.Database, astrName) Then Return Nothing

        Dim aRespCodes As New CZenvitecCommandRespCodes
        aRespCodes.Create(astrName, aTable.RowCount)
        For nRow As Integer = 0 To aTable.RowCount - 1
            Dim astrRanges() As String = aTable.GetItemString(nRow, RESPCODE).Split(";"c)
            Dim aRanges(astrRanges.Length - 1) As CProcessRange
            For nByte As Integer = 0 To astrRanges.Length - 1
                Dim strRange As String = astrRanges(nByte).Trim
                If strRange.IndexOf(CProcessRange.cSeparator) = -1 Then strRange = strRange & CProcessRange.cSeparator & strRange
                aRanges(nByte) = CProcessRange.Parse(strRange, TypeCode.Byte)
            Next nByte
            aRespCodes.SetItem(nRow, aRanges, aTable.GetItemString(nRow, RESPCLASS), aTable.GetItemString(nRow, RESPTEXT))
        Next nRow
        aTable.Close()

        m_ResponseCodes.Add(astrName, aRespCodes)
        Return aRespCodes
    End Function

End Class

''' <summary>
''' Communication module over a communication database: its commands are CZenvitecCommand
''' objects, the database's _MAIN row OPTIMIZE_CMDSEQ switches command optimisation on, and the
''' response codes take their texts from the database's dictionary.
''' </summary>
Public Class CZenvitecCommunicationModule
    Inherits CCommunicationModule

    Protected Sub New(ByVal aEventLog As IEventLog)
        MyBase.New(aEventLog)
    End Sub

    Public Overloads Shared Function Create(ByVal aEventLog As IEventLog) As CZenvitecCommunicationModule
        Return New CZenvitecCommunicationModule(aEventLog)
    End Function

    Protected Overrides Function CreateCommand() As CCommand
        Return New CZenvitecCommand
    End Function

    Public Overloads Overrides Function Create(ByVal aComBase As CCommunicationBase) As Boolean
        If Not MyBase.Create(aComBase) Then Return False

        Dim aZenvitecBase As CZenvitecCommunicationBase = TryCast(aComBase, CZenvitecCommunicationBase)
        If aZenvitecBase IsNot Nothing Then
            Dim aMainTable As New CZenvitecComMainTable
            If aMainTable.TryOpen(aZenvitecBase.ModelDatabase) Then
                m_bOptimize = aMainTable.IsCmdOptimize
                aMainTable.Close()
            End If
            If aZenvitecBase.LanguageTable IsNot Nothing Then SetLanguage(aZenvitecBase.LanguageTable)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gives the response codes of every command the texts of this language.
    ''' </summary>
    Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable) As Boolean
        If aLanguageTable Is Nothing Then Return False
        For nCmd As Integer = 0 To CommandList.Count - 1
            Dim aCommand As CZenvitecCommand = TryCast(CommandList(nCmd), CZenvitecCommand)
            If aCommand IsNot Nothing AndAlso aCommand.ResponseCodes IsNot Nothing Then
                aCommand.ResponseCodes.SetLanguage(aLanguageTable)
            End If
        Next nCmd
        Return True
    End Function

End Class
