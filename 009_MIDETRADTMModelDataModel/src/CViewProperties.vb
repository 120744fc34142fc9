' Holds one CViewProperty per view property name and answers whether an item is visible, locked,
' writeable or readable for a given user level. Create must run first to fill the array; before
' that every lookup returns Nothing and the state checks fall back to CTriState.NULL. Entries are
' addressed by position, so the order of PropertyNames must match eViewProperty, which in the base
' class is VISIBLE, LOCKED, WRITE, READ. Derived classes can supply their own names and defaults
' by overriding PropertyNames and PropertyDefaults.
Imports LANTAVIA.Libraries.Core


Public Class CViewProperties
   Protected m_Properties() As CViewProperty = Nothing
   Public Shared ReadOnly PROPERTIES() As String = {"VISIBLE", "LOCKED", "WRITE", "READ"}
   ''' <summary>
   ''' One default per entry of PROPERTIES, matched by index; all four are False.
   ''' </summary>
   Protected Shared ReadOnly VIEWDEFAULTS() As Boolean = {False, False, False, False}

   ''' <summary>
   ''' Values serve as indexes into m_Properties, so they must stay in step with the order of
   ''' PropertyNames.
   ''' </summary>
   Friend Enum eViewProperty
      vcpVisible
      vcpLocked
      vcpWriteable
      vcpReadable
   End Enum

   Public Sub New()
      MyBase.New()
   End Sub

   ''' <summary>
   ''' Takes the array length from the source and clones every entry through the provider; the
   ''' source's array is read without a null check, so the source must already have been created.
   ''' </summary>
   Protected Sub New(ByVal aProperties As CViewProperties, ByVal aProvider As ICloneProvider)
      MyBase.New()
      ReDim m_Properties(aProperties.m_Properties.Length - 1)
      Dim lnProp As Integer
      For lnProp = 0 To m_Properties.Length - 1
         m_Properties(lnProp) = aProperties.m_Properties(lnProp).Clone(aProvider)
      Next
   End Sub


   Protected Function GetViewProperty(ByVal anProperty As Integer) As CViewProperty
      If m_Properties Is Nothing Then Return Nothing
      ' Out-of-range indexes, negatives included, give Nothing instead of throwing.
      If anProperty < 0 OrElse anProperty >= m_Properties.Length Then Return Nothing
      Return m_Properties(anProperty)
   End Function

   ''' <summary>
   ''' Finds the name's position in PropertyNames and returns the entry at the same position,
   ''' relying on Create having built m_Properties from those same names.
   ''' </summary>
   Protected Function GetViewProperty(ByVal astrProperty As String) As CViewProperty
      If m_Properties Is Nothing Then Return Nothing
      Dim lstrProps() As String = Me.PropertyNames
      Dim lnProp As Integer
      For lnProp = 0 To lstrProps.Length - 1
         If lstrProps(lnProp) = astrProperty Then
            Return m_Properties(lnProp)
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Returns the entry of PropertyDefaults at the name's index in PropertyNames, so both arrays
   ''' must share length and order.
   ''' </summary>
   Protected Function GetDefault(ByVal astrProperty As String) As Boolean
      Dim lstrProps() As String = Me.PropertyNames
      Dim lnProp As Integer
      For lnProp = 0 To lstrProps.Length - 1
         If lstrProps(lnProp) = astrProperty Then
            Return Me.PropertyDefaults(lnProp)
         End If
      Next
      Return False ' return false if property not contained
   End Function

   ''' <summary>
   ''' A missing entry yields CTriState.NULL; otherwise the entry decides from its own state or from
   ''' the user level, as do the three checks below.
   ''' </summary>
   Protected Function Visible(ByVal anUserLevel As Integer) As CTriState
      Dim lViewProperty As CViewProperty = Me.GetViewProperty(eViewProperty.vcpVisible)
      If lViewProperty Is Nothing Then Return CTriState.NULL
      Return lViewProperty.GetState(anUserLevel)
   End Function

   Protected Function Locked(ByVal anUserLevel As Integer) As CTriState
      Dim lViewProperty As CViewProperty = Me.GetViewProperty(eViewProperty.vcpLocked)
      If lViewProperty Is Nothing Then Return CTriState.NULL
      Return lViewProperty.GetState(anUserLevel)
   End Function

   Protected Function Writeable(ByVal anUserLevel As Integer) As CTriState
      Dim lViewProperty As CViewProperty = Me.GetViewProperty(eViewProperty.vcpWriteable)
      If lViewProperty Is Nothing Then Return CTriState.NULL
      Return lViewProperty.GetState(anUserLevel)
   End Function

   Protected Function Readable(ByVal anUserLevel As Integer) As CTriState
      Dim lViewProperty As CViewProperty = Me.GetViewProperty(eViewProperty.vcpReadable)
      If lViewProperty Is Nothing Then Return CTriState.NULL
      Return lViewProperty.GetState(anUserLevel)
   End Function

   Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
      Dim lProperty As CViewProperty = Me.GetViewProperty(astrProperty)
      If lProperty Is Nothing Then Exit Sub
      lProperty.Enabled = abValue
   End Sub

   Friend Sub SetEnabled(ByVal anProperty As Integer, ByVal abValue As Boolean)
      Dim lProperty As CViewProperty = Me.GetViewProperty(anProperty)
      If lProperty Is Nothing Then Exit Sub
      lProperty.Enabled = abValue
   End Sub

   ''' <summary>
   ''' Passes both flags to CViewProperty.Xor, which sets an explicit state only when exactly one of
   ''' them is True.
   ''' </summary>
   Friend Sub SetXorEnabled(ByVal anProperty As Integer, ByVal abXorValue1 As Boolean, ByVal abXorValue2 As Boolean)
      Dim lProperty As CViewProperty = Me.GetViewProperty(anProperty)
      If lProperty Is Nothing Then Exit Sub
      lProperty.Xor(abXorValue1, abXorValue2)
   End Sub

   Protected Overridable ReadOnly Property PropertyNames() As String()
      Get
         Return PROPERTIES
      End Get
   End Property

   Protected Overridable ReadOnly Property PropertyDefaults() As Boolean()
      Get
         Return VIEWDEFAULTS
      End Get
   End Property

   ''' <summary>
   ''' The new entry's empty-granted flag is the default for that property name.
   ''' </summary>
   Protected Overridable Function CreateViewProperty(ByVal astrAccessClass As String, ByVal astrProperty As String) As CViewProperty
      Return New CViewProperty(astrAccessClass, GetDefault(astrProperty))
   End Function

   Public Shared Function Contains(ByVal astrProperty As String) As Boolean
      ' Checks only the base PROPERTIES list, not names supplied by a derived PropertyNames.
      Return Not Array.IndexOf(PROPERTIES, astrProperty) = -1
   End Function

   Public Sub Create()
      ' must be sure to get the property names from the property derived class
      Dim lstrProps() As String = Me.PropertyNames
      ReDim m_Properties(lstrProps.Length - 1)
      Dim lnProp As Integer
      Dim lstrProp As String
      ' Replaces any existing entries with fresh parameterless CViewProperty objects, one per
      ' name.
      For Each lstrProp In lstrProps
         m_Properties(lnProp) = New CViewProperty()
         lnProp += 1
      Next
   End Sub

   ''' <summary>
   ''' Anything but an explicit false counts as visible; writeable and readable follow the same
   ''' rule.
   ''' </summary>
   Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
      Dim lTriState As CTriState = Visible(anUserLevel)
      Return Not lTriState.IsFalse
   End Function

   ''' <summary>
   ''' Locked only when the state is explicitly true, the opposite default from the other three
   ''' checks.
   ''' </summary>
   Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
      Dim lTriState As CTriState = Locked(anUserLevel)
      Return lTriState.IsTrue
   End Function

   Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
      Dim lTriState As CTriState = Writeable(anUserLevel)
      Return Not lTriState.IsFalse
   End Function

   Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
      Dim lTriState As CTriState = Readable(anUserLevel)
      Return Not lTriState.IsFalse
   End Function

   Public Overridable Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties
      Return New CViewProperties(Me, aProvider)
   End Function
End Class
