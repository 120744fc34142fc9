Option Explicit On
Option Strict On

Namespace StatusBar

    ''' <summary>
    ''' State for the FDT user role.
    ''' </summary>
    Public Class CUserRoleState
        Inherits CState

#Region " Instance constructor "

        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Holds the role behind both State and StateByEnum and stays at the enum's default (0)
        ''' until one of them is set.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.UserRoleStates

#End Region ' Private members

#Region " Public properites "

        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                ' Same check as the other states, against UserRoleStates.
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.UserRoleStates), Value) = False Then
                    ' Only the Integer path checks the value, so an Integer outside UserRoleStates
                    ' never reaches m_State from here.
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.UserRoleStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.UserRoleStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.UserRoleStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.UserRoleStates)
                ' This setter stores the value without the IsDefined check.
                m_State = Value
            End Set
        End Property

#End Region ' Public properites

        Protected Overrides Function Create(ByVal aState As CState) As CState
            Dim myClone As New CUserRoleState
            ' The copy goes through the checked Integer setter, so a source CState whose value is
            ' not a UserRoleStates member makes Create throw InvalidEnumArgumentException.
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

End Namespace
