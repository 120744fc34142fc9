' Holds the configuration of one panel state: text, tooltip, up to two icons, and whether the
' second icon is shown as an animation. Each setter that actually changes a value raises
' StatePropertyChanged, which the owning states collection passes on to the panel with the state's
' position. Subclasses supply the State value through a typed enumeration and a Create factory
' that Clone uses before copying the shared values.
Option Explicit On
Option Strict On

Namespace StatusBar

    ''' <summary>
    ''' Base class for a configuration of each state of a <see cref="CPanel">panel</see>.
    ''' </summary>
    ''' <remarks>Inherit from this class to add further states.</remarks>
    Public MustInherit Class CState
        Implements ICloneable

#Region " Events "

        Friend Event StatePropertyChanged(ByVal stateChanged As StateChangedEvents)

#End Region ' Events

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CState">CState</see> class.
        ''' </summary>
        ''' <remarks>Inherit from this class to add further states.</remarks>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        Private m_Text As String
        Private m_ToolTipText As String
        ''' <summary>
        ''' Two slots, indexed by the Icons enumeration: 0 is the main icon and 1 the optional
        ''' second icon.
        ''' </summary>
        Private m_Icon(1) As System.Drawing.Icon
        Private m_AnimatedIcon As Boolean

#End Region ' Private members

#Region " Public Properties "

        Public Property Icon() As System.Drawing.Icon
            Get
                Return m_Icon(0)
            End Get
            Set(ByVal Value As System.Drawing.Icon)
                ' Compared by reference, so assigning the same Icon object raises nothing.
                If m_Icon(0) IsNot Value Then
                    m_Icon(0) = Value
                    RaiseEvent StatePropertyChanged(StateChangedEvents.IconChanged)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Index with the Icons enumeration; the panel reads slot 1 to decide between joining and
        ''' animating.
        ''' </summary>
        Public ReadOnly Property Icon(ByVal aIconIndex As Icons) As System.Drawing.Icon
            Get
                Return m_Icon(CInt(aIconIndex))
            End Get
        End Property

        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing as equal to an empty string, so changing
                ' Nothing to "" raises no event.
                If m_Text <> Value Then
                    m_Text = Value
                    RaiseEvent StatePropertyChanged(StateChangedEvents.TextChanged)
                End If
            End Set
        End Property

        Public Property ToolTipText() As String
            Get
                Return m_ToolTipText
            End Get
            Set(ByVal Value As String)
                If m_ToolTipText <> Value Then
                    m_ToolTipText = Value
                    RaiseEvent StatePropertyChanged(StateChangedEvents.ToolTipTextChanged)
                End If
            End Set
        End Property

        Friend ReadOnly Property AnimatedIcon() As Boolean
            Get
                Return m_AnimatedIcon
            End Get
        End Property

#End Region ' Public properties

#Region " Public methods "

        ''' <summary>
        ''' The animated flag is stored only together with a changed icon; if the slot already holds
        ''' this icon, both the flag and the event are skipped.
        ''' </summary>
        Public Sub SetIcon(ByVal aIcon As System.Drawing.Icon, ByVal aIconIndex As Icons, ByVal aAnimatedIcon As Boolean)
            If m_Icon(CInt(aIconIndex)) IsNot aIcon Then
                m_Icon(CInt(aIconIndex)) = aIcon
                m_AnimatedIcon = aAnimatedIcon
                RaiseEvent StatePropertyChanged(StateChangedEvents.IconChanged)
            End If
        End Sub

#End Region ' Public methods

#Region " Constants "

        ''' <summary>
        ''' Values match the slots of m_Icon.
        ''' </summary>
        Public Enum Icons
            Icon1 = 0
            Icon2 = 1
        End Enum

#End Region ' Constants

#Region " Enumerations "

        Friend Enum StateChangedEvents
            IconChanged
            TextChanged
            TextVisibleChanged
            ToolTipTextChanged
        End Enum

#End Region ' Enumerations

#Region " ICloneable Members "

        ''' <summary>
        ''' Create supplies the right subclass with State already set; the shared values are then
        ''' copied, and icons are shared by reference rather than duplicated.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim myClone As CState = Create(Me)
            myClone.Text = Me.Text
            myClone.ToolTipText = Me.ToolTipText
            myClone.Icon = Me.Icon
            myClone.SetIcon(Me.Icon(Icons.Icon2), Icons.Icon2, Me.AnimatedIcon)
            Return myClone
        End Function

#End Region ' ICloneable Members

#Region " MustOverride members "

        ''' <summary>
        ''' Integer form of the subclass's enumeration; the panel also uses it as a position in its
        ''' states collection.
        ''' </summary>
        Public MustOverride Property State() As Integer
        Protected MustOverride Function Create(ByVal aState As CState) As CState

#End Region ' MustOverride members

    End Class

#Region " Derived Classes "

    ''' <summary>
    ''' State for progress pane.
    ''' </summary>
    Public Class CProgressState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CProgressState">CProgressState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As ProgressStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Setting a value that ProgressStates does not define throws InvalidEnumArgumentException.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(ProgressStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(ProgressStates))
                Else
                    Me.StateByEnum = CType(Value, ProgressStates)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Typed access that sets any value without the check done by State.
        ''' </summary>
        Public Property StateByEnum() As ProgressStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As ProgressStates)
                If m_State <> Value Then
                    m_State = Value
                End If
            End Set
        End Property

#End Region ' Public properites

        ''' <summary>
        ''' Factory for CState.Clone; the State value goes through the checked setter.
        ''' </summary>
        Protected Overrides Function Create(ByVal aState As CState) As CState
            Dim myClone As New CProgressState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

#End Region ' Derived Classes

End Namespace
