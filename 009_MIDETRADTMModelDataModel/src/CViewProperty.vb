' View property that combines an explicit tri-state with the access check inherited from
' CAccessProperty. A state that is not null, or a property without access control, wins in
' GetState; otherwise the state comes from whether the user level is granted.
Imports LANTAVIA.Libraries.Core


Public Class CViewProperty
   Inherits CAccessProperty

   Private m_TriState As New CTriState

   Public Sub New()
      MyBase.New()
      m_TriState = New CTriState
   End Sub

   Public Sub New(ByVal astrAccessClass As String, ByVal abEmptyGranted As Boolean)
      MyBase.New(astrAccessClass, abEmptyGranted)
      m_TriState = New CTriState
   End Sub

   Protected Sub New(ByVal aProperty As CViewProperty, ByVal aProvider As ICloneProvider)
      MyBase.New(aProperty, aProvider)
      ' Sharing the state object is harmless here because Enabled and Xor replace it instead of
      ' changing it.
      m_TriState = aProperty.m_TriState
   End Sub

   Public WriteOnly Property Enabled() As Boolean
      Set(ByVal value As Boolean)
         m_TriState = New CTriState(value)
      End Set
   End Property

   ''' <summary>
   ''' Xor(True, False) sets True, Xor(False, True) sets False, and equal flags reset to a fresh
   ''' CTriState.
   ''' </summary>
   Public Sub [Xor](ByVal abValue1 As Boolean, ByVal abValue2 As Boolean)
      If abValue1 Xor abValue2 Then
         m_TriState = New CTriState(abValue1)
      Else
         m_TriState = New CTriState
      End If
   End Sub

   Public Function GetState(ByVal nUserLevel As Integer) As CTriState
      If Not Me.IsAccessControled OrElse Not m_TriState.IsNull Then Return m_TriState
      Return New CTriState(IsGranted(nUserLevel))
   End Function

   Public Function GetState() As CTriState
      Return m_TriState
   End Function

   Public Overridable Function Clone(ByVal aProvider As ICloneProvider) As CViewProperty
      Return New CViewProperty(Me, aProvider)
   End Function

End Class
