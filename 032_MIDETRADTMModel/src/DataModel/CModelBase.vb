' Defines an abstract process-model base that owns a default block definition and an optional
' table of block dependency tables keyed by block key. Derived classes supply the model,
' communication and channel databases, the language tables, the language loading and the factories
' for communication and channel objects. The integer OpenLanguage overload only converts a locale
' ID to a three-letter language code and passes it to the derived string overload. Close and
' GetBlockDefinition both work on the block definition created in the constructor.
#If Not IKSVERSION Then
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
#Else
Imports LANTAVIALibrariesProcessModel.LANTAVIA.Libraries.ProcessModel
Imports MidetraDtmModelCommunicationModel.MIDETRA.DTM.Model.CommunicationModel
Imports MidetraDtmModelChannelModel.MIDETRA.DTM.Model.ChannelModel
#End If

Namespace DataModel
    Public MustInherit Class CModelBase
        Inherits CProcessModelBase

        ''' <summary>
        ''' Created in the constructor, so GetBlockDefinition and Close always have an instance to
        ''' use.
        ''' </summary>
        Private m_BlockDef As CDefaultBlockDef
        ''' <summary>
        ''' Stays Nothing until the first AddBlockDependTable call, so derived code reading it must
        ''' allow for Nothing.
        ''' </summary>
        Protected m_BlockDependTables As Hashtable

        Public MustOverride ReadOnly Property ModelDatabase() As CModelDatabase

        Public MustOverride ReadOnly Property ComModelDatabase() As CModelDatabase

        Public MustOverride ReadOnly Property ChannelModelDatabase() As CModelDatabase

        Public MustOverride Overloads Function OpenLanguage(ByVal astrLanguageId As String) As Boolean

        Public Overloads Function OpenLanguage(ByVal anLCID As Integer) As Boolean
            ' The locale ID, for example 1031, is turned into a three-letter code, and the string
            ' overload does the actual loading.
            Return OpenLanguage(CDictionaryDesc.LCIDToThreeLetterISO(anLCID))
        End Function

        Public MustOverride ReadOnly Property LanguageTable() As CLanguageTable

        Public MustOverride ReadOnly Property ComLanguageTable() As CLanguageTable

        Public MustOverride ReadOnly Property ChannelLanguageTable() As CLanguageTable

        Public MustOverride Function CreateCommunicationBase(ByVal astrProtocol As String, _
            ByVal astrFileName As String) As CCommunicationBase

        Public MustOverride Function CreateChannelBase(ByVal astrProtocol As String, _
            ByVal astrFileName As String) As CChannelBase

        Public MustOverride Function CreateCommunicationModule() As CCommunicationModule

        Public MustOverride Function CreateChannelModule() As CChannelModule

        Public Overrides Sub Close()
            CType(m_BlockDef, CProcessBlockDef).Close()
        End Sub

        Public Overrides Function GetBlockDefinition() As CProcessBlockDef
            Return m_BlockDef
        End Function

        Public Sub New()
            MyBase.New()
            m_BlockDef = New CDefaultBlockDef
            m_BlockDependTables = Nothing
        End Sub

        Public Sub AddBlockDependTable(ByVal aBlockKey As CProcessKey, _
            ByVal aBlockDependTable As CProcessDependTable)

            If m_BlockDependTables Is Nothing Then m_BlockDependTables = New Hashtable
            ' The table key is the Key of the process key, and Hashtable.Add throws on a duplicate
            ' key, so each block can register only one dependency table.
            m_BlockDependTables.Add(aBlockKey.Key, aBlockDependTable)
        End Sub

    End Class
End Namespace
