' Presents a separator inside a group as a function argument. Like the group parameter argument,
' it keeps a local tree-item flag change and otherwise falls back to the group item's flags for
' the current user level. On Detach it writes the flags to the group item before the separator
' argument's own Detach, and combines both event results.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.ProcessModel

Public Class CGroupSeparatorArgument : inherits CSeparatorArgument
    Private m_GroupItem As CGroupItem = Nothing
    Private m_TreeItemFlags As CArgProperties = New CArgProperties()

    Public Sub New(ByVal aGroupItem As CGroupItem, ByVal aSeparator As CSeparator)
        MyBase.New(aSeparator)
        m_GroupItem = aGroupItem
    End Sub

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim eft As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim treeFlags As CArgProperties = Nothing
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            eft = IFunctionNotify.ftEvent.ftArgState
        End If

        ' Runs even when nothing changed, and then passes Nothing.
        m_GroupItem.SetArgProperties(treeFlags)
        Return eft Or MyBase.Detach(astrClient)
    End Function


    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' retrieve the default label value for the separator:
        Dim res As CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, m_GroupItem.Type)
        ' The shared Empty value, compared by reference, maps to Nothing.
        If res Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return res.ToString
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            ' Same name;type;key format as the group parameter argument's ID.
            Return String.Join(";", New String() {m_GroupItem.Name, m_GroupItem.Type, m_GroupItem.Key})
        End Get
    End Property

    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then
                Return m_TreeItemFlags.TreeItemFlags
            End If
            Dim _argProperties As CArgProperties = New CArgProperties
            ' Only reached when no local change is held; the current user level is passed to the
            ' group item.
            m_GroupItem.GetArgProperties(_argProperties, m_nUserLevel)
            Return _argProperties.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            Dim _argProperties As CArgProperties = New CArgProperties
            m_GroupItem.GetArgProperties(_argProperties, m_nUserLevel)
            ' Stores only a value that differs from the group item's flags. Setting it back
            ' undoes an earlier change.
            If _argProperties.TreeItemFlags <> Value Then
                m_TreeItemFlags = New CArgProperties(Value)
            Else
                m_TreeItemFlags = New CArgProperties()
            End If
        End Set
    End Property

End Class
