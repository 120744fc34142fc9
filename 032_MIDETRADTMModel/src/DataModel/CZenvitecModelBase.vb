Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel

Namespace DataModel

    ''' <summary>
    ''' The model over the device database: the model database of one device version with its
    ''' dictionary, and, beside it, the communication and channel databases that the model's
    ''' protocol table (_SDC_ + protocol, named by the _MAIN row PROTOCOL) names. The protocol's
    ''' creators build the communication and channel objects.
    ''' </summary>
    Public Class CZenvitecModelBase
        Inherits CModelBase

#Region "TCreators"

        ''' <summary>
        ''' The factories of one bus protocol. Without them no communication or channel object is
        ''' built.
        ''' </summary>
        Public Class TCreators

            ''' <summary>
            ''' The two base factories receive the model database, the file name taken from the
            ''' protocol table and the protocol name. The two module factories receive only the
            ''' event log. Any of the four may be Nothing, and the model's matching Create method
            ''' then returns Nothing without building anything.
            ''' </summary>
            Public Delegate Function DCreateCommunicationBase(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecCommunicationBase
            Public Delegate Function DCreateCommunicationModule(ByVal aEventLog As IEventLog) As CZenvitecCommunicationModule
            Public Delegate Function DCreateChannelBase(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecChannelBase
            Public Delegate Function DCreateChannelModule(ByVal aEventLog As IEventLog) As CZenvitecChannelModule

            Private m_strBusCategory As String = String.Empty
            Private m_ComBase As DCreateCommunicationBase = Nothing
            Private m_ComModule As DCreateCommunicationModule = Nothing
            Private m_ChannelBase As DCreateChannelBase = Nothing
            Private m_ChannelModule As DCreateChannelModule = Nothing

            ''' <summary>
            ''' With no factories set, every Create method of the model returns Nothing. The model
            ''' constructor puts such an instance in place when it is given no creators, so the
            ''' model never has to check the holder itself for Nothing.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' The five values are kept as given and none is checked. A Nothing delegate shows up
            ''' only later, as a Nothing result from the matching Create method of the model.
            ''' </summary>
            Public Sub New(ByVal astrBusCategory As String, _
                           ByVal aComBase As DCreateCommunicationBase, _
                           ByVal aComModule As DCreateCommunicationModule, _
                           ByVal aChannelBase As DCreateChannelBase, _
                           ByVal aChannelModule As DCreateChannelModule)
                m_strBusCategory = astrBusCategory
                m_ComBase = aComBase
                m_ComModule = aComModule
                m_ChannelBase = aChannelBase
                m_ChannelModule = aChannelModule
            End Sub

            Public ReadOnly Property BusCategory() As String
                Get
                    Return m_strBusCategory
                End Get
            End Property

            Public ReadOnly Property CommunicationBase() As DCreateCommunicationBase
                Get
                    Return m_ComBase
                End Get
            End Property

            Public ReadOnly Property CommunicationModule() As DCreateCommunicationModule
                Get
                    Return m_ComModule
                End Get
            End Property

            Public ReadOnly Property ChannelBase() As DCreateChannelBase
                Get
                    Return m_ChannelBase
                End Get
            End Property

            Public ReadOnly Property ChannelModule() As DCreateChannelModule
                Get
                    Return m_ChannelModule
                End Get
            End Property

        End Class

#End Region

#Region "declarations"

        ''' <summary>
        ''' The application's dictionary beside the device's (source _STRING).
        ''' </summary>
        Private Const COMMONDICTIONARY As String = "DTMCommon"

        Public Const ZENVITECDATASOURCE As String = "Zenvitec Database"

        ''' <summary>
        ''' The model owns this database. It is created in the constructor, opened by Open and
        ''' closed by Close, and every other member uses it without a Nothing check.
        ''' </summary>
        Private m_ModelDatabase As CZenvitecModelDatabase = Nothing
        Private m_Creators As TCreators = Nothing
        Private m_EventLog As IEventLog = Nothing
        ''' <summary>
        ''' This is set only when CreateCommunicationBase(protocol, file) has opened the database it
        ''' built, and Close clears it. ComModelDatabase and ComLanguageTable return Nothing while
        ''' it is unset.
        ''' </summary>
        Private m_ComBase As CZenvitecCommunicationBase = Nothing
        ''' <summary>
        ''' This holds whatever the channel factory returned, Nothing included, and the model does
        ''' not open it. OpenLanguage switches it only once it reports IsOpen, while Close closes it
        ''' in every case.
        ''' </summary>
        Private m_ChannelBase As CZenvitecChannelBase = Nothing

#End Region

#Region "constructors"

        Public Sub New(ByVal astrRootPath As String, ByVal astrDataModelPath As String, ByVal aVersion As CVersionDesc, _
                       ByVal anLCID As Integer, ByVal aEventLog As IEventLog, ByVal aCreators As TCreators)
            MyBase.New()
            m_EventLog = aEventLog
            m_Creators = aCreators
            ' After this line m_Creators is never Nothing, so the Create methods only test the
            ' individual delegates.
            If m_Creators Is Nothing Then m_Creators = New TCreators
            ' The dictionary description pairs the database name, derived from the model file's
            ' path, with the common dictionary and the given LCID. The model database is only
            ' constructed here; Open opens it.
            Dim strDatabaseName As String = CZenvitecDatabase.GetDatabaseNameFromFileName(astrDataModelPath)
            Dim aDictDesc As New CDictionaryDesc(strDatabaseName, COMMONDICTIONARY, anLCID)
            m_ModelDatabase = New CZenvitecModelDatabase(astrRootPath, astrDataModelPath, aVersion, aDictDesc, aEventLog)
        End Sub

#End Region

#Region "protocol"

        ''' <summary>
        ''' The model's primary protocol: the name of its protocol table (_SDC_...).
        ''' </summary>
        Public ReadOnly Property Protocol() As String
            Get
                ' Each read opens a new main table on the model database, so the model must
                ' already be open. If the table fails to open, or there is no primary-protocol row
                ' (-1), the result is the empty string, and OpenProtocolTable then turns that into
                ' Nothing.
                Dim aMainTable As New CZenvitecMainTable
                If Not aMainTable.Open(m_ModelDatabase) Then Return String.Empty
                Dim nRow As Integer = aMainTable.PrimProtocolRow
                If nRow = -1 Then Return String.Empty
                Return aMainTable.GetItemString(nRow, CZenvitecTable.NAME)
            End Get
        End Property

        Public ReadOnly Property Creators() As TCreators
            Get
                Return m_Creators
            End Get
        End Property

        ''' <summary>
        ''' Nothing comes back for an empty protocol or for a table that does not open. In either
        ''' case the parameterless Create methods return before any factory is called.
        ''' </summary>
        Private Function OpenProtocolTable(ByVal astrProtocol As String) As CZenvitecSDCTable
            If astrProtocol = String.Empty Then Return Nothing
            Dim aSDCTable As New CZenvitecSDCTable
            If Not aSDCTable.Open(m_ModelDatabase, astrProtocol) Then Return Nothing
            Return aSDCTable
        End Function

        ''' <summary>
        ''' The communication database of the protocol (DEVICE_DATA), opened.
        ''' </summary>
        Public Overloads Function CreateCommunicationBase() As CCommunicationBase
            ' Protocol reopens the main table on every read, so it is read once into a local. The
            ' same name then both opens the protocol table and is passed on to the factory.
            Dim strProtocol As String = Protocol
            Dim aSDCTable As CZenvitecSDCTable = OpenProtocolTable(strProtocol)
            If aSDCTable Is Nothing Then Return Nothing
            ' The file name is the protocol table's device entry. If it is empty, the overload
            ' returns Nothing without calling the factory.
            Return CreateCommunicationBase(strProtocol, aSDCTable.GetDeviceBase())
        End Function

        ''' <summary>
        ''' The channel database of the protocol (DPV0_SETTINGS_FILE), not yet opened.
        ''' </summary>
        Public Overloads Function CreateChannelBase() As CChannelBase
            Dim strProtocol As String = Protocol
            Dim aSDCTable As CZenvitecSDCTable = OpenProtocolTable(strProtocol)
            If aSDCTable Is Nothing Then Return Nothing
            ' Unlike the communication path, this overload does not check the channel file name,
            ' so an empty name still reaches the factory.
            Return CreateChannelBase(strProtocol, aSDCTable.GetChannelBase())
        End Function

#End Region

#Region "CModelBase"

        Public Overrides ReadOnly Property ModelDatabase() As CModelDatabase
            Get
                Return m_ModelDatabase
            End Get
        End Property

        Public Overrides ReadOnly Property ComModelDatabase() As CModelDatabase
            Get
                If m_ComBase Is Nothing Then Return Nothing
                Return m_ComBase.ModelDatabase
            End Get
        End Property

        Public Overrides ReadOnly Property ChannelModelDatabase() As CModelDatabase
            Get
                If m_ChannelBase Is Nothing Then Return Nothing
                Return m_ChannelBase.ModelDatabase
            End Get
        End Property

        ''' <summary>
        ''' Switches the model and the open communication and channel databases to the language.
        ''' </summary>
        Public Overloads Overrides Function OpenLanguage(ByVal astrLanguageId As String) As Boolean
            ' The And operator does not short-circuit, so each open database is switched even
            ' after an earlier one has failed. The result is True only if every switched database
            ' succeeded. Databases that are not open are skipped and do not affect the result.
            Dim bOK As Boolean = m_ModelDatabase.OpenLanguage(astrLanguageId)
            If m_ComBase IsNot Nothing AndAlso m_ComBase.IsOpen Then bOK = bOK And m_ComBase.OpenLanguage(astrLanguageId)
            If m_ChannelBase IsNot Nothing AndAlso m_ChannelBase.IsOpen Then bOK = bOK And m_ChannelBase.OpenLanguage(astrLanguageId)
            Return bOK
        End Function

        Public Overrides ReadOnly Property LanguageTable() As CLanguageTable
            Get
                Return m_ModelDatabase.LanguageTable
            End Get
        End Property

        Public Overrides ReadOnly Property ComLanguageTable() As CLanguageTable
            Get
                If m_ComBase Is Nothing Then Return Nothing
                Return m_ComBase.LanguageTable
            End Get
        End Property

        Public Overrides ReadOnly Property ChannelLanguageTable() As CLanguageTable
            Get
                If m_ChannelBase Is Nothing Then Return Nothing
                Return m_ChannelBase.LanguageTable
            End Get
        End Property

        Public Overloads Overrides Function CreateCommunicationBase(ByVal astrProtocol As String, ByVal astrFileName As String) As CCommunicationBase
            ' The factory is not called without both a delegate and a file name. An object that is
            ' built but fails to open is traced and dropped, and m_ComBase then keeps its earlier
            ' value.
            If m_Creators.CommunicationBase Is Nothing OrElse astrFileName = String.Empty Then Return Nothing
            Dim aComBase As CZenvitecCommunicationBase = m_Creators.CommunicationBase.Invoke(m_ModelDatabase, astrFileName, astrProtocol)
            If aComBase Is Nothing Then Return Nothing
            If Not aComBase.Open() Then
                CTraceLog.TraceErrorCC(m_EventLog, "Error opening communication database {0}", astrFileName)
                Return Nothing
            End If
            ' Only a database that opened is kept. From then on it is seen by ComModelDatabase,
            ' ComLanguageTable and OpenLanguage, and Close will close it.
            m_ComBase = aComBase
            Return aComBase
        End Function

        Public Overloads Overrides Function CreateChannelBase(ByVal astrProtocol As String, ByVal astrFileName As String) As CChannelBase
            If m_Creators.ChannelBase Is Nothing Then Return Nothing
            ' The result is stored exactly as the factory returns it, Nothing included, and it is
            ' not opened here.
            m_ChannelBase = m_Creators.ChannelBase.Invoke(m_ModelDatabase, astrFileName, astrProtocol)
            Return m_ChannelBase
        End Function

        Public Overrides Function CreateCommunicationModule() As CCommunicationModule
            ' Each call builds a new module on the model's event log. The model keeps no reference
            ' to it, so Close does not touch it.
            If m_Creators.CommunicationModule Is Nothing Then Return Nothing
            Return m_Creators.CommunicationModule.Invoke(m_EventLog)
        End Function

        Public Overrides Function CreateChannelModule() As CChannelModule
            If m_Creators.ChannelModule Is Nothing Then Return Nothing
            Return m_Creators.ChannelModule.Invoke(m_EventLog)
        End Function

#End Region

#Region "CProcessModelBase"

        ''' <summary>
        ''' The kind of data source; the mirror of the DTM checks for it.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return ZENVITECDATASOURCE
            End Get
        End Property

        ''' <summary>
        ''' Opens the model database of the device version (False when no _VERSION row matches)
        ''' with its default language, and builds the generated _MAIN group and the joined tree
        ''' that the groups are read from.
        ''' </summary>
        Public Overrides Function Open() As Boolean
            ' If the model is already open, this returns True at once and does not rebuild the
            ' main group or the joined tree.
            If m_ModelDatabase.IsOpen Then Return True
            ' Every failure path closes the model database before returning False. IsOpen
            ' therefore stays False, and the next Open starts again from the beginning.
            If Not m_ModelDatabase.Open() Then
                CTraceLog.TraceErrorCC(m_EventLog, "Error opening model database")
                m_ModelDatabase.Close()
                Return False
            End If

            Dim aDatabase As CZenvitecDatabase = m_ModelDatabase.Database
            ' The main group is built before the joined tree, and a failure here stops Open before
            ' the tree is created.
            If Not aDatabase.CreateMainGroup(New CMainBlockDesc) Then
                m_ModelDatabase.Close()
                Return False
            End If
            ' The joined tree is built over exactly these two blocks: the singleton block and the
            ' main parameter block. Its result is only tested for Nothing and is not kept.
            Dim astrBlocks() As String = {m_ModelDatabase.SingletonBlockName, CMainParameterTable.MAINPARAMETER}
            If CZenvitecJoinedTreeTable.Create(aDatabase, astrBlocks) Is Nothing Then
                m_ModelDatabase.Close()
                Return False
            End If
            Return True
        End Function

        Public Overrides ReadOnly Property IsOpen() As Boolean
            Get
                Return m_ModelDatabase.IsOpen
            End Get
        End Property

        Public Overrides Sub Close()
            ' The communication and channel bases are closed and released before the model
            ' database. Afterwards their Com and Channel properties return Nothing. The channel
            ' base is closed even if it was never opened.
            If m_ComBase IsNot Nothing Then m_ComBase.Close() : m_ComBase = Nothing
            If m_ChannelBase IsNot Nothing Then m_ChannelBase.Close() : m_ChannelBase = Nothing
            m_ModelDatabase.Close()
            MyBase.Close()
        End Sub

        ''' <summary>
        ''' Each call returns a new table on the model database; nothing is cached between calls.
        ''' </summary>
        Public Overrides Function GetGroupTable() As CProcessGroupTable
            Return New CZenvitecGroupTable(m_ModelDatabase)
        End Function

        Public Overrides Function CreateGroupDesc() As CProcessGroupDesc
            Return New CZenvitecGroupDesc(m_ModelDatabase.Database)
        End Function

        Public Overrides Function CreateBlockTable() As CProcessBlockTable
            ' A new default table is initialised with New before it is returned, and it is not
            ' filled from the model database.
            Dim aBlockTable As New CDefaultBlockTable
            aBlockTable.[New]()
            Return aBlockTable
        End Function

        Public Overrides Function CreateBlockDesc() As CProcessBlockDesc
            Return New CZenvitecModelBlockDesc(m_ModelDatabase)
        End Function

        Public Overrides Function CreateBlockData() As CProcessBlockData
            ' The block data is built on m_BlockDependTables, a member that this class inherits.
            Return New CZenvitecModelBlockData(m_BlockDependTables)
        End Function

        ''' <summary>
        ''' These values are fixed: the model is never simulated, uses no alarm sequence, and its
        ''' three rates are all 1.
        ''' </summary>
        Public Overrides ReadOnly Property IsSimulated() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property UseAlarmSequence() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ASRRate() As Double
            Get
                Return 1
            End Get
        End Property

        Public Overrides ReadOnly Property MirrorRate() As Short
            Get
                Return 1
            End Get
        End Property

        Public Overrides ReadOnly Property AlarmRate() As Short
            Get
                Return 1
            End Get
        End Property

#End Region

    End Class

End Namespace
