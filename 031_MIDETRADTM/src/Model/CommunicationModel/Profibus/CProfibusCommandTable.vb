' Exposes PROFIBUS command rows from the database. The Address property builds a CProfibusAddress
' from the slot and index columns of the first row, and Create lets table copies keep this
' PROFIBUS type.
Imports System
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model

Namespace Model.CommunicationModel.Profibus
Public Class CProfibusCommandTable
    Inherits CZenvitecCommandTable

    ''' <summary>
    ''' Column names read from the commands table by Address.
    ''' </summary>
    Private Const SLOT As String = "Slot"
    Private Const RELINDEX As String = "RelIndex"
    Private Const ABSINDEX As String = "AbsIndex"


    ' --------------------------------------------------------------------------
    ' constructor methods
    ' --------------------------------------------------------------------------
    Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)
        ' Used only through Create, which wraps an existing table.
        MyBase.New(aDatabase, aTable)
    End Sub

    Public Sub New(ByVal aDatabase As CZenvitecDatabase)
        MyBase.New(aDatabase)

    End Sub

    Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
        MyBase.New(aDatabase.Database)
    End Sub

    ' --------------------------------------------------------------------------
    ' public class methods
    ' --------------------------------------------------------------------------
    Protected Overrides Function Create(ByVal aDatabase As CZenvitecDatabase, _
                                        ByVal aTable As CZenvitecTable) As CZenvitecCommandTable
        ' Returning this subtype keeps tables produced through Create as PROFIBUS tables with the
        ' PROFIBUS Address.
        Return New CProfibusCommandTable(aDatabase, aTable)
    End Function

    ' --------------------------------------------------------------------------
    ' public class properties
    ' --------------------------------------------------------------------------
    Public Overrides ReadOnly Property Address() As MIDETRA.DTM.Model.CommunicationModel.CCommandAddress
        Get
            ' A new address object is built on every access, always from row 0. Cells that do not
            ' parse become -1, so IsValid then returns False.
            Return New CProfibusAddress( _
                    m_CommandsTable.GetItemString(0, SLOT), _
                    m_CommandsTable.GetItemString(0, RELINDEX), _
                    m_CommandsTable.GetItemString(0, ABSINDEX))
        End Get
    End Property

End Class


End Namespace
