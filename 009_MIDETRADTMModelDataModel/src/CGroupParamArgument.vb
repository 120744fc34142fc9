' Presents a parameter that sits in a group, adding tree-item flags held for the group item on top
' of the parameter argument. When there is no local change, tree-item flags are read through the
' group item. Detach first writes the tree flags to the group item, then lets the parameter
' argument commit its own changes, and combines both results with Or.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.ProcessModel

Public Class CGroupParamArgument : Inherits CParamArgument
    Private m_GroupItem As CGroupItem = Nothing
    Private m_TreeItemFlags As CArgProperties = New CArgProperties()

    Public Sub New(ByVal aGroupItem As CGroupItem, ByVal aParameter As CParameter)
        MyBase.New(aParameter)
        m_GroupItem = aGroupItem
    End Sub

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim eft As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim treeFlags As CArgProperties = Nothing
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            eft = IFunctionNotify.ftEvent.ftArgState
        End If

        ' Called even without a change, in which case Nothing is passed.
        m_GroupItem.SetArgProperties(treeFlags)
        ' Or keeps ftArgState from either side and ftArgValue from the base.
        Return eft Or MyBase.Detach(astrClient)
    End Function


    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' The group item's type is used as the type key in place of the "_PARAMETER" key of the
        ' base class.
        Dim res As CProcessValue = m_Parameter.GetValueFromTypeKey(a_strToken, m_GroupItem.Type)
        If res Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return res.ToString
    End Function
    Public Overrides ReadOnly Property ID() As String
        Get
            ' Name, type and key joined by semicolons, e.g. "Item1;Param;K1".
            Return String.Join(";", New String() {m_GroupItem.Name, m_GroupItem.Type, m_GroupItem.Key})
        End Get
    End Property

    Public Overrides Property IconIndex() As Integer
        Get
            ' Only forwards to the base, so an icon change is still held until Detach.
            Return MyBase.IconIndex
        End Get
        Set(ByVal Value As Integer)
            MyBase.IconIndex = Value
        End Set
    End Property

    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then
                Return m_TreeItemFlags.TreeItemFlags
            End If
            Dim _argProperties As CArgProperties = New CArgProperties
            m_GroupItem.GetArgProperties(_argProperties, m_nUserLevel)
            Return _argProperties.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            Dim _argProperties As CArgProperties = New CArgProperties
            m_GroupItem.GetArgProperties(_argProperties, m_nUserLevel)
            ' Stores only a value that differs from the group item. A later reset to that value
            ' clears the earlier change.
            If _argProperties.TreeItemFlags <> Value Then
                m_TreeItemFlags = New CArgProperties(Value)
            Else
                m_TreeItemFlags = New CArgProperties()
            End If
        End Set
    End Property

End Class
