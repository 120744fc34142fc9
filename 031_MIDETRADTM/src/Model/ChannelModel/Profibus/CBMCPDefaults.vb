Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Profibus
''' <summary>
''' <para>Corresponds to the database table _DPV0_BMCP_DEFAULTS.</para>
''' </summary>
Public Class CProfibusBMCPDefaultTable
    Inherits CZenvitecModuleTable

    ''' <summary>
    ''' Table name. Rows are keyed on the Meaning column.
    ''' </summary>
    Protected Const BMCP_DEFAULTS As String = "_DPV0_BMCP_DEFAULTS"
    Protected Const MEANING As String = "Meaning"
    Public Const HEXVALUE As String = "HexValue"

    Public Sub New(ByVal aChannelbase As CZenvitecChannelBase)
        MyBase.New(aChannelbase)
    End Sub

    ''' <summary>The database table name.</summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return BMCP_DEFAULTS
        End Get
    End Property

    ''' <summary>The name of the primary ID column in the table.</summary>
    Public Overrides ReadOnly Property PrimaryIDColumnName() As String
        Get
            ' Entry IDs therefore hold the Meaning text, not a number.
            Return MEANING
        End Get
    End Property
End Class

''' <summary>
''' <para>An entry in the _DPV0_BMCP_DEFAULTS table.</para>
''' </summary>
Public Class CProfibusBMCPDefault
    Inherits CModuleEntry

    Private m_HexValue As String = String.Empty

    Public Sub New(ByVal aID As String)
        MyBase.New(aID)
    End Sub

    Public Overrides Function ToString() As String
        Return ID & "=" & m_HexValue
    End Function

    Public Overrides Function Init(ByVal aBMCPDefaultsTable As CModuleTable, ByVal anIndex As Integer) As Boolean
        ' Kept as the raw string, with no hex parsing here.
        m_HexValue = aBMCPDefaultsTable.GetModuleItem(anIndex, CProfibusBMCPDefaultTable.HEXVALUE)
        Return True
    End Function

    ''' <summary>
    ''' Retrieves the hex value associated with the BMCP default.
    ''' </summary>
    Public Overloads ReadOnly Property HexValue() As String
        Get
            Return m_HexValue
        End Get
    End Property
End Class

End Namespace
