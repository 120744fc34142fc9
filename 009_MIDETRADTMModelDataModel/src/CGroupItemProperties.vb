' Adds a fifth view property, PRINTABLE, to the four base properties of CViewProperties for a
' single group item. Names and defaults are parallel arrays, and the enum value 4 indexes the new
' entry. Create builds one view property per name, using the access class the group description
' gives for that item and property. IsPrintable reads the tri-state for a user level and treats
' only an explicit false as not printable.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog

Public Class CGroupItemProperties : Inherits CViewProperties

 ''' <summary>
 ''' Both arrays must stay aligned by index. PRINTABLE sits at 4 to match vcpPrintable.
 ''' </summary>
 Public Shared ReadOnly GROUPITEMPROPERTIES As String() = {PROPERTIES(0), PROPERTIES(1), PROPERTIES(2), PROPERTIES(3), "PRINTABLE"}
 Protected Shared ReadOnly GROUPITEMDEFAULTS As Boolean() = {VIEWDEFAULTS(0), VIEWDEFAULTS(1), VIEWDEFAULTS(2), VIEWDEFAULTS(3), True}

 Friend Enum eGroupItemProperty
  vcpPrintable = 4
 End Enum

 Public Sub New()
  MyBase.new()
 End Sub
 Protected Sub New(ByVal aProperty As CGroupItemProperties, ByVal aProvider As ICloneProvider)
  MyBase.new(aProperty, aProvider)
 End Sub

 ''' <summary>
 ''' Returns NULL when no element exists at that index, for example before Create.
 ''' </summary>
 Protected Function Printable(ByVal anUserLevel As Integer) As CTriState

  Dim cElement As CViewProperty = GetViewProperty(eGroupItemProperty.vcpPrintable)

  If cElement Is Nothing Then
   Return CTriState.NULL
  End If

  Return cElement.GetState(anUserLevel)
 End Function

 Protected Overrides ReadOnly Property PropertyNames() As String()
  Get
   Return GROUPITEMPROPERTIES
  End Get
 End Property
 Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
  Get
   Return GROUPITEMDEFAULTS
  End Get
 End Property

 Public Sub Create(ByVal anIndex As Integer, ByVal aGroupDesc As CZenvitecGroupDesc)

  Dim strProperties As String() = PropertyNames
  Dim nIndex As Integer
  Dim strClass As String
  Dim strProperty As String

  ' Drops any earlier properties and sizes the array to the current name list.
  ReDim m_Properties(strProperties.Length - 1)

  For nIndex = 0 To strProperties.Length - 1
   strProperty = strProperties(nIndex)
   strClass = aGroupDesc.GetItemAccessClass(anIndex, strProperty)
   m_Properties(nIndex) = CreateViewProperty(strClass, strProperty)
  Next
 End Sub

 ''' <summary>
 ''' An undetermined state counts as printable: NULL gives True, and only false gives False.
 ''' </summary>
 Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean

  Dim cState As CTriState = Printable(anUserLevel)
  Return (Not cState.IsFalse)
 End Function

 Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties

  Return New CGroupItemProperties(Me, aProvider)
 End Function

End Class
