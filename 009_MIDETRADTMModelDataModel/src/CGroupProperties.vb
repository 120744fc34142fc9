' Extends the four base view properties with EXPANDED and PRINTABLE, for a whole group rather than
' one item. Names, defaults and the enum line up by index: EXPANDED is 4 with default False, and
' PRINTABLE is 5 with default True. Create takes each property's access class from the group
' description by property name alone. The query methods turn a per-level tri-state into a Boolean,
' and only an explicit false gives False.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog

Public Class CGroupProperties : Inherits CViewProperties

 ''' <summary>
 ''' These arrays are parallel, and vcpExpanded = 4 and vcpPrintable = 5 index into them. Reordering
 ''' them requires changing the enum too.
 ''' </summary>
 Public Shared ReadOnly GROUPPROPERTIES As String() = {PROPERTIES(0), PROPERTIES(1), PROPERTIES(2), PROPERTIES(3), "EXPANDED", "PRINTABLE"}
 Protected Shared ReadOnly GROUPDEFAULTS As Boolean() = {VIEWDEFAULTS(0), VIEWDEFAULTS(1), VIEWDEFAULTS(2), VIEWDEFAULTS(3), False, True}

 Friend Enum eGroupProperty
  vcpExpanded = 4
  vcpPrintable
 End Enum

 Public Sub New()
  MyBase.new()
 End Sub
 Protected Sub New(ByVal aProperty As CGroupProperties, ByVal aProvider As ICloneProvider)
  MyBase.new(aProperty, aProvider)
 End Sub

 ''' <summary>
 ''' Returns NULL if the element is missing, for example before Create.
 ''' </summary>
 Protected Function Expanded(ByVal anUserLevel As Integer) As CTriState

  Dim cElement As CViewProperty = GetViewProperty(eGroupProperty.vcpExpanded)

  If cElement Is Nothing Then
   Return CTriState.NULL
  End If

  Return cElement.GetState(anUserLevel)
 End Function

 Protected Function Printable(ByVal anUserLevel As Integer) As CTriState

  Dim cElement As CViewProperty = GetViewProperty(eGroupProperty.vcpPrintable)

  If cElement Is Nothing Then
   Return CTriState.NULL
  End If

  Return cElement.GetState(anUserLevel)
 End Function

 Protected Overrides ReadOnly Property PropertyNames() As String()
  Get
   Return GROUPPROPERTIES
  End Get
 End Property
 Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
  Get
   Return GROUPDEFAULTS
  End Get
 End Property

 ''' <summary>
 ''' Unlike the item version, this needs no index: the access class is looked up per property name
 ''' on the group itself.
 ''' </summary>
 Public Sub Create(ByVal aGroupDesc As CZenvitecGroupDesc)

  Dim strProperties As String() = PropertyNames
  Dim nIndex As Integer
  Dim strClass As String
  Dim strProperty As String

  ' Replaces any earlier properties; the array length follows PropertyNames.
  ReDim m_Properties(strProperties.Length - 1)

  For nIndex = 0 To strProperties.Length - 1
   strProperty = strProperties(nIndex)
   strClass = aGroupDesc.GetAccessClass(strProperty)
   m_Properties(nIndex) = CreateViewProperty(strClass, strProperty)
  Next
 End Sub

 ''' <summary>
 ''' NULL yields True, so an undetermined state counts as expanded.
 ''' </summary>
 Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean

  Dim cState As CTriState = Expanded(anUserLevel)
  Return (Not cState.IsFalse)
 End Function

 ''' <summary>
 ''' Same rule: only an explicit false makes the group not printable.
 ''' </summary>
 Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean

  Dim cState As CTriState = Printable(anUserLevel)
  Return (Not cState.IsFalse)
 End Function

 Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties

  Return New CGroupProperties(Me, aProvider)
 End Function

End Class
