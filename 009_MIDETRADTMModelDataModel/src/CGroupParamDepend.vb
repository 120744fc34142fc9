' Exposes a group item that stands for a parameter as a function argument. Both constructors look
' up the item's CParameter through its accessor by the item key and keep it. The name, the
' argument object and the validity flag all rest on that lookup.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'***********************************************************************************************
' Class which is used a function Argument for grouppar
'***********************************************************************************************
Public Class CGroupParamDepend
  Inherits CGroupItemDepend

  Private m_Parameter As CParameter = Nothing
  Public Sub New(ByVal aGroupItem As CGroupItem)
    MyBase.New(aGroupItem)
    Dim GroupItemAccessor As IGroupItemAccessor = aGroupItem.Accessor
    m_Parameter = GroupItemAccessor.GetParameter(aGroupItem.Key)
  End Sub

  ''' <summary>
  ''' The base constructor has already cloned the group item, so the parameter is looked up again
  ''' from the clone's accessor instead of being copied from aDepend.
  ''' </summary>
  Protected Sub New(ByVal aDepend As CGroupParamDepend, ByVal aProvider As ICloneProvider)
    MyBase.New(aDepend, aProvider)
    Dim GroupItemAccessor As IGroupItemAccessor = m_GroupItem.Accessor
    m_Parameter = GroupItemAccessor.GetParameter(m_GroupItem.Key)
  End Sub

#Region "Resolve as a FunctionArgument"
  Public Overrides ReadOnly Property Name() As String
    Get
      ' The item key follows the inherited name after a backslash, so items of one group with
      ' different keys get different names.
      Return (String.Format("[GROUPPARAM]{0}", MyBase.Name + "\" + m_GroupItem.Key))
    End Get
  End Property

  Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
    Get
      Return (New CGroupParamArgument(m_GroupItem, m_Parameter))
    End Get
  End Property

  Public Overrides ReadOnly Property IsValidArgument() As Boolean
    Get
      ' False when the accessor found no parameter for the key.
      Return (m_Parameter IsNot Nothing)
    End Get
  End Property
#End Region

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CGroupParamDepend(Me, aProvider))
  End Function

End Class
