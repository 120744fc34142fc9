Imports System.Text.RegularExpressions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'*************************************************************************************************************
' Class which holds information for transforming an edit value to a raw value or a raw value to a display value
' Raw value is the value put in sent or read in the measuring device
'*************************************************************************************************************
Public Class CGroupDepend
  Inherits CDependFuncArg
  Implements IViewProperty

  Protected m_Group As CGroup = Nothing
  Public Sub New(ByVal aGroup As CGroup)
    m_Group = aGroup
  End Sub

  ' Essential for cloning
  Protected Sub New(ByVal aDepend As CGroupDepend, ByVal aProvider As ICloneProvider)
    ' Clones the group through the provider, so the copy never shares the source's group.
    m_Group = CType(CCloneProvider.SelfCloneOf(aProvider, aDepend.m_Group), CGroup)
  End Sub

#Region "Function name"
  Public Overrides ReadOnly Property Name() As String
    Get
      ' m_Group must be set; Example: group "G" gives "[GROUP]G".
      Return (String.Format("[GROUP]{0}", m_Group.Name))
    End Get
  End Property

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CGroupDepend(Me, aProvider))
  End Function
#End Region

#Region "Resolve as a FunctionArgument"
  Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
    Get
      Return (New CGroupArgument(m_Group))
    End Get
  End Property

  ' Handling of viewing properties
  Public Overridable Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
    ' Forwards the enabled state to the whole group, not to a single item.
    m_Group.SetEnabled(astrProperty, abValue)
  End Sub
#End Region

End Class
