' Holds one ApplicationStatusStates value for the CState pattern, exposed both as the enum through
' StateByEnum and as the integer State that CState code works with. Integers are checked with
' Enum.IsDefined before conversion, so an undefined value raises InvalidEnumArgumentException and
' leaves the stored value unchanged. Create builds a new instance by reading the source's integer
' State.
Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel

Imports GUIPatternLib

Namespace StatusBar

  Public Class CApplicationStatusState
    Inherits CState


    Private m_State As ApplicationStatusStates

#Region "Construction area"
    Public Sub New()
      MyBase.New
    End Sub
#End Region

#Region "Public methods"
#Region "Property's"
#Region "ICState"
    Public Overrides Property State() As Integer
      Get
        Return CInt(Me.StateByEnum)
      End Get
      Set(ByVal Value As Integer)
        If Not [Enum].IsDefined(GetType(ApplicationStatusStates), Value) Then
          Throw New InvalidEnumArgumentException( _
            "Value", _
            Value, _
            GetType(ApplicationStatusStates))
        End If
        Me.StateByEnum = CType(Value, ApplicationStatusStates)
      End Set
    End Property
#End Region

    Public Property StateByEnum() As ApplicationStatusStates
      Get
        Return Me.m_State
      End Get
      Set(ByVal Value As ApplicationStatusStates)
        If Me.m_State <> Value Then
          Me.m_State = Value
        End If
      End Set
    End Property

#End Region
#End Region

#Region "Protected methods"
    Protected Overrides Function Create( _
          ByVal aState As CState _
        ) As CState
      Dim vInstance As CApplicationStatusState

      vInstance = New CApplicationStatusState
      ' This goes through the validated integer setter, so a source whose State is not a defined
      ' ApplicationStatusStates value makes Create throw.
      vInstance.State = aState.State

      Return vInstance
    End Function

#End Region
  End Class

End Namespace
