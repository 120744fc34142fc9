' Wraps the module code table, keyed by ModuleTypeID, and defines the entry whose Init copies the
' ModuleTypeD and HexCode columns of one row into read-only properties.
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Profibus
''' <summary>
''' <para>Corresponds to the database tables _DPV0_BMCP_CFG_DATA_CODES, _DPV1_BMCP_CFG_DATA_CODES.</para>
''' </summary>
Public Class CProfibusModuleCodesTable
    Inherits CZenvitecModuleTable

    Protected Const MODULE_CODES As String = "_DPV0_BMCP_CFG_DATA_CODES"
    Protected Const MODULETYPEID As String = "ModuleTypeID"

    ''' <summary>
    ''' Public so that entries and callers can name the columns of this table.
    ''' </summary>
    Public Const MODULETYPED As String = "ModuleTypeD" ' Entry in table
    Public Const HEXCODE As String = "HexCode" ' Entry in table

    Public Sub New(ByVal aChannelbase As CZenvitecChannelBase)
        MyBase.New(aChannelbase)
    End Sub

    ''' <summary>The database table name.</summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return MODULE_CODES
        End Get
    End Property

    ''' <summary>The name of the primary ID column in the table.</summary>
    Public Overrides ReadOnly Property PrimaryIDColumnName() As String
        Get
            Return MODULETYPEID
        End Get
    End Property
End Class

''' <summary>
''' <para>An entry in the _DPV0_BMCP_CFG_DATA_CODES table.</para>
''' </summary>
Public Class CProfibusModuleCode
    Inherits CModuleEntry

    Private m_TypeD As String = String.Empty
    Private m_HexCode As String = String.Empty

    Public Sub New(ByVal aID As String)
        MyBase.New(aID)
    End Sub

    ''' <summary>
    ''' For example, ID "M1" with TypeD "X" and HexCode "0x11" gives "M1=X|0x11".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ID & "=" & m_TypeD & "|" & m_HexCode
    End Function

    Public Overrides Function Init(ByVal aModuleCodeTable As CModuleTable, ByVal anIndex As Integer) As Boolean
        ' Uses literal column names equal to MODULETYPED and HEXCODE, so renaming a column means
        ' changing both places. Init always reports success.
        m_TypeD = aModuleCodeTable.GetModuleItem(anIndex, "ModuleTypeD")
        m_HexCode = aModuleCodeTable.GetModuleItem(anIndex, "HexCode")
        Return True
    End Function

    Public ReadOnly Property TypeD() As String
        Get
            Return m_TypeD
        End Get
    End Property
    Public ReadOnly Property HexCode() As String
        Get
            Return m_HexCode
        End Get
    End Property
End Class
End Namespace
