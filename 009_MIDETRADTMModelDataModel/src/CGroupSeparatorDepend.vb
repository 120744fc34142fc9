' Wraps a group item that stands for a separator. Its CSeparator is looked up through the item's
' accessor by the item key, and the name tagged [GROUPSEPARAT], the CGroupSeparatorArgument and
' the validity flag all build on that lookup.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'***********************************************************************************************
' Class which is used a function Argument for Groupseparator
'***********************************************************************************************
Public Class CGroupSeparatorDepend
  Inherits CGroupItemDepend

  Private m_Separator As CSeparator = Nothing
  Public Sub New(ByVal aGroupItem As CGroupItem)
    MyBase.New(aGroupItem)
    Dim GroupItemAccessor As IGroupItemAccessor = aGroupItem.Accessor
    m_Separator = GroupItemAccessor.GetSeparator(aGroupItem.Key)
  End Sub

  ' Essential for cloning
  Protected Sub New(ByVal aDepend As CGroupSeparatorDepend, ByVal aProvider As ICloneProvider)
    ' m_GroupItem now holds the clone made by the base constructor, so the separator comes from
    ' that clone's accessor rather than from aDepend.
    MyBase.New(aDepend, aProvider)
    Dim GroupItemAccessor As IGroupItemAccessor = m_GroupItem.Accessor
    m_Separator = GroupItemAccessor.GetSeparator(m_GroupItem.Key)
  End Sub

#Region "Resolve as a FunctionArgument"
  Public Overrides ReadOnly Property Name() As String
    Get
      Return (String.Format("[GROUPSEPARAT]{0}", MyBase.Name + "\" + m_GroupItem.Key))
    End Get
  End Property

  Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
    Get
      ' A new argument object is built on every read, even when the separator lookup returned
      ' Nothing.
      Return (New CGroupSeparatorArgument(m_GroupItem, m_Separator))
    End Get
  End Property

  Public Overrides ReadOnly Property IsValidArgument() As Boolean
    Get
      ' Becomes false when GetSeparator gave Nothing for the key.
      Return (m_Separator IsNot Nothing)
    End Get
  End Property
#End Region

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CGroupSeparatorDepend(Me, aProvider))
  End Function

End Class
