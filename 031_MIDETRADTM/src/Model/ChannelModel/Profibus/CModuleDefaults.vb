Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Profibus

''' <summary>
''' <para>Corresponds to the database table _DPV0_BMCP_CFG_DATA_DEFAULTS.</para>
''' </summary>
Public Class CProfibusModuleDefaultsTable
    Inherits CZenvitecModuleTable

    ''' <summary>
    ''' Table name. The base class loads the rows from this table.
    ''' </summary>
    Protected Const MODULE_DEFAULTS As String = "_DPV0_BMCP_CFG_DATA_DEFAULTS"

    ''' <summary>
    ''' Column names read by CProfibusModuleDefault.Init.
    ''' </summary>
    Public Const MODULETYPEID As String = "ModuleTypeID"
    Public Const ASSOCIATEDCHANNELS As String = "AssociatedChannels"
    Public Const PARAMETER As String = "Parameter" '  Entry in table

    Public Sub New(ByVal aChannelbase As CZenvitecChannelBase)
        MyBase.New(aChannelbase)
    End Sub

    ''' <summary>The database table name.</summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return MODULE_DEFAULTS
        End Get
    End Property

    ''' <summary>The name of the primary ID column in the table.</summary>
    Public Overrides ReadOnly Property PrimaryIDColumnName() As String
        Get
            Return "ID"
        End Get
    End Property
End Class

''' <summary>
''' <para>An entry in the _DPV0_BMCP_CFG_DATA_DEFAULTS table.</para>
''' <para>Tthe Profibus variant uses the ID column as the Module Slot in combination with the ModuleTypeID.</para>
''' </summary>
Public Class CProfibusModuleDefault
    Inherits CModuleEntry

    Private m_ModuleTypeID As String = String.Empty
    ''' <summary>-1 indicates "keine Einsteckkarte"</summary>
    Private m_ModuleSlot As Integer = -1
    ''' <summary>
    ''' Filled in Init through CreateChannel, so every child is a CProfibusIOChannel.
    ''' </summary>
    Private m_AssocChannels As New CEntryList(True)
    Private m_AssocParameter As String ' the device parameter defining the content of the module

    Public Sub New(ByVal aID As String)
        MyBase.New(aID)
    End Sub

    Public Overrides Function ToString() As String
        ' Example: an entry with ID 2, type M1 and four channels gives "2=M1|[4]".
        Return ID & "=" & m_ModuleTypeID & "|" & "[" & m_AssocChannels.Values.Count & "]"
    End Function

    ''' <summary>
    ''' Disassembles the incoming assoc param string and builds the associated channel list.
    ''' </summary>
    ''' <returns>False on error.</returns>
    Public Overrides Function Init(ByVal aModuleDefaultsTable As CModuleTable, ByVal anIndex As Integer) As Boolean

        ' Get ModuleTypeID.
        m_ModuleTypeID = aModuleDefaultsTable.GetModuleItem(anIndex, CProfibusModuleDefaultsTable.MODULETYPEID)

        ' Get the associated Parameter.
        m_AssocParameter = aModuleDefaultsTable.GetModuleItem(anIndex, CProfibusModuleDefaultsTable.PARAMETER)
        ' A parameter reference is reduced to the bare parameter name. Any other text is kept as
        ' it is.
        If CZenvitecDependParser.IsParamRef(m_AssocParameter) Then
            m_AssocParameter = CZenvitecDependParser.GetNameFromRef(m_AssocParameter)
        End If

        ' Connect the associated channel entries to the module
        Dim lstrChannels As String = aModuleDefaultsTable.GetModuleItem(anIndex, CProfibusModuleDefaultsTable.ASSOCIATEDCHANNELS)
        ' ChannelBase must be a CZenvitecChannelBase, or the cast throws.
        With CType(aModuleDefaultsTable.ChannelBase, CZenvitecChannelBase)
            ' The AssociatedChannels cell holds the name of the table from which this module's
            ' channels are loaded.
            Dim lModuleTable As CModuleTable = .CreateChannelTable(lstrChannels)

            ' On failure, the ModuleTypeID and AssocParameter already read are kept, and
            ' ModuleSlot stays as it was.
            If Not CChannelModule.CreateModuleList(lModuleTable, m_AssocChannels, AddressOf CreateChannel, "channels") Then
                CTraceLog.TraceErrorCC(.EventLog, "Error creating channels of table {0}", lstrChannels)
                Return False
            End If

            ' Slot is a Byte, so a real module slot is 0 to 255 and -1 can only mean that there
            ' are no channels.
            If m_AssocChannels.Count > 0 Then
                ' All channels are in one module: The slot number of the first channel is therefore used in all.
                m_ModuleSlot = CType(m_AssocChannels.GetByIndex(0), CProfibusIOChannel).Slot
                ' Check if all channels were associated with the same module
                For i As Integer = 1 To m_AssocChannels.Count - 1
                    ' The cast relies on CreateChannel having built every child.
                    Dim ltrChannel As CProfibusIOChannel = CType(m_AssocChannels.GetByIndex(i), CProfibusIOChannel)
                    ' On a mismatch, ModuleSlot keeps the first channel's slot even though Init
                    ' returns False.
                    If ltrChannel.Slot <> m_ModuleSlot Then
                        CTraceLog.TraceWarningCC(.EventLog, "Invalid channel configuration in table {0}", lstrChannels)
                        Return False
                    End If
                Next
            Else
                ' An empty channel table is not an error. It yields slot -1 and returns True.
                m_ModuleSlot = -1
            End If
        End With
        Return True
    End Function

    ''' <summary>Retrieves the associated channels.</summary>
    Public Overrides ReadOnly Property Children() As CEntryList
        Get
            Return m_AssocChannels
        End Get
    End Property

    ''' <summary>ModuleTypeId of the module.</summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_ModuleTypeID
        End Get
    End Property

    ''' <summary>
    ''' Passed as the factory to CreateModuleList. The CProfibusIOChannel casts in Init depend on
    ''' it.
    ''' </summary>
    Protected Function CreateChannel(ByVal aID As String) As CModuleEntry
        Return New CProfibusIOChannel(aID)
    End Function

    Public ReadOnly Property ModuleTypeID() As String
        Get
            Return m_ModuleTypeID
        End Get
    End Property
    ''' <summary>-1 indicates "keine Einsteckkarte"</summary>
    Public ReadOnly Property ModuleSlot() As Integer
        Get
            Return m_ModuleSlot
        End Get
    End Property
    Public ReadOnly Property AssocParameter() As String
        Get
            Return m_AssocParameter
        End Get
    End Property
End Class

End Namespace
