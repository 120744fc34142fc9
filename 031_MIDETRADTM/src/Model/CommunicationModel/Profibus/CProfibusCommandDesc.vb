Imports System
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.CommunicationModel.Profibus

Namespace Model.CommunicationModel.Profibus
Public Class CProfibusCommandDesc
    Inherits CZenvitecCommandDesc

    ' --------------------------------------------------------------------------
    ' constant members for data types
    ' --------------------------------------------------------------------------
    Protected Const PROFIBUS_DATE As String = "PROFIBUS_DATE"
    ''' <summary>
    ''' Size in bytes of one PROFIBUS_DATE value.
    ''' </summary>
    Private Const SIZEOF_DATE As Integer = 7

    ' Table to manage additional data types supported by the Profibus protocol
    Private Shared m_SpecificTypeTable() As CZenvitecCommandDesc.TTypeTableItem = { _
                                New CZenvitecCommandDesc.TTypeTableItem(PROFIBUS_DATE, CCommandDataType.eDataType.eDate)}
    ' Table containing all supported data types for the Profibus data handler
    ' The initialization is done in the TypeTable() property
    Private Shared m_TypeTable() As CZenvitecCommandDesc.TTypeTableItem = Nothing

    ' --------------------------------------------------------------------------
    ' constructor methods
    ' --------------------------------------------------------------------------
    Public Sub New(ByVal aDatabase As CZenvitecDatabase)
        MyBase.New(aDatabase)
    End Sub

    Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
        MyBase.New(aDatabase.Database)
    End Sub

    Public Sub New()

    End Sub

    ' -------------------------------------------------------------------------
    ' overload functions for date element
    ' -------------------------------------------------------------------------
    '
    ' --------------------------------------------------------------------------
    ' function IsDate()
    '   Determines if the datatype is a date
    '
    ' Parameter :
    '   astrDataType        data type
    '
    ' Return :
    '   True    if date element
    ' --------------------------------------------------------------------------
    Protected Overloads Overrides Function IsDate(ByVal astrDataType As String) As Boolean
        Return astrDataType = PROFIBUS_DATE
    End Function

    ' --------------------------------------------------------------------------
    ' function GetSizeOf()
    '   Get the size of the Elementtype
    '
    ' Parameter :
    '   astrDataType        data type
    '
    ' Return :
    '   size of elementtype
    ' --------------------------------------------------------------------------
    Protected Overloads Overrides Function GetSizeOf(ByVal astrDataType As String) _
                                            As Integer
        ' Only PROFIBUS_DATE has a size here. Every other type name returns -1.
        If Me.IsDate(astrDataType) Then
            Return SIZEOF_DATE
        End If

        Return -1
    End Function

    ' ------------------------------------------------------------------------------
    ' Function GetCommandTable() as CZenvitecCommandTable 
    '
    '   Create a new CProfibusCommandTable object
    '
    ' Parameter :
    '
    ' Retrun : 
    '   A new CProfibusCommandTable class instance
    '
    ' -------------------------------------------------------------------------------------
    Public Overrides Function GetCommandTable() As CZenvitecCommandTable
        ' Returns a new table on each call, bound to m_Database.
        Return New CProfibusCommandTable(m_Database)
    End Function

    ' -------------------------------------------------------------------------------------------
    ' Description : 
    ' ============
    ' Get the type table for the data handler
    '
    '
    ' -------------------------------------------------------------------------------------------
    Protected Overrides ReadOnly Property TypeTable() As TTypeTableItem()
        Get

            ' After the first build, every instance receives this same array.
            If Not m_TypeTable Is Nothing Then
                Return m_TypeTable
            End If

            Dim baseTypeTable() As CZenvitecCommandDesc.TTypeTableItem = MyBase.TypeTable

            ' initialize the type table with the size necessary containing
            ' base data type elements and profibus specific data types
            ReDim m_TypeTable((baseTypeTable.Length + m_SpecificTypeTable.Length - 1))
            baseTypeTable.CopyTo(m_TypeTable, 0)
            m_SpecificTypeTable.CopyTo(m_TypeTable, baseTypeTable.Length)
            Return m_TypeTable
        End Get
    End Property

End Class

End Namespace
