' Holds one status bar panel's live values: the text, tooltip and icon of its current state,
' copied from its collection of configured states, plus its minimum width and text visibility.
' Switching the state index copies those values out of the configured state at that position and
' raises StateChanged; later edits to the current configured state come back through the states
' collection's event and raise PanelPropertyChanged with the kind of change. Icons come from
' GetConfiguredIcon, which either joins a state's two icons side by side or, for animated states,
' alternates between them on each call. The remaining classes are CState subclasses whose State is
' backed by a specific enumeration.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace StatusBar

    ''' <summary>
    ''' This class contains the configuration of a panel in the statusbar.
    ''' </summary>
    Partial Public Class CPanel
        Implements ICloneable

#Region " Events "

        ''' <summary>
        ''' Raised after a state switch, when Text, ToolTipText and Icon have all been refreshed
        ''' together.
        ''' </summary>
        Friend Event StateChanged()
        ''' <summary>
        ''' Raised for a single changed value, with PanelChangedEvents naming which one.
        ''' </summary>
        Friend Event PanelPropertyChanged(ByVal propertyChanged As PanelChangedEvents)

#End Region ' Events

#Region " Instance constructor "

        Public Sub New(ByVal aPanelType As StatusBarPanels)
            m_PanelType = aPanelType
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' WithEvents, so replacing the collection through ConfiguredStates also moves the
        ''' StatePropertyChanged handler to the new collection.
        ''' </summary>
        Private WithEvents m_ConfiguredStates As New CStatesCollection
        ''' <summary>
        ''' Position within the owning panel collection; that collection assigns it on Add, on
        ''' indexed set and after Remove.
        ''' </summary>
        Private m_Index As Integer

        Private m_Icon As System.Drawing.Icon
        Private m_PanelType As StatusBarPanels
        ''' <summary>
        ''' Position in m_ConfiguredStates of the current state; it starts at 0, which is why
        ''' InitializeState exists.
        ''' </summary>
        Private m_State As Integer
        Private m_Text As String = ""
        Private m_ToolTipText As String = ""
        Private m_TextVisible As Boolean = True
        Private m_MinWidth As Integer
        ''' <summary>
        ''' Grows only inside UpdateConfiguredStates and never shrinks; on equal length the first
        ''' text seen is kept.
        ''' </summary>
        Private m_LongestText As String = String.Empty
        Private m_LongestTextState As Integer

        ''' <summary>
        ''' Releases the native icon handle created by Bitmap.GetHicon, which Icon.FromHandle does
        ''' not take ownership of.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="DestroyIcon")> _
        Private Shared Function DestroyIcon(ByVal handle As IntPtr) As Boolean
        End Function

#End Region ' Private members

#Region " Public properties "

        Public ReadOnly Property PanelType() As StatusBarPanels
            Get
                Return m_PanelType
            End Get
        End Property

        Public ReadOnly Property Icon() As System.Drawing.Icon
            Get
                Return m_Icon
            End Get
        End Property

        Public ReadOnly Property State() As Integer
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_Text
            End Get
        End Property

        Public ReadOnly Property ToolTipText() As String
            Get
                Return m_ToolTipText
            End Get
        End Property

        Public ReadOnly Property MinWidth() As Integer
            Get
                Return m_MinWidth
            End Get
        End Property

        Public ReadOnly Property LongestText() As String
            Get
                Return Me.m_LongestText
            End Get
        End Property

        Public ReadOnly Property LongestTextState() As Integer
            Get
                Return Me.m_LongestTextState
            End Get
        End Property

        Public Property ConfiguredStates() As CStatesCollection
            Get
                Return m_ConfiguredStates
            End Get
            Set(ByVal Value As CStatesCollection)
                m_ConfiguredStates = Value
            End Set
        End Property

        Public Property TextVisible() As Boolean
            Get
                Return m_TextVisible
            End Get
            Set(ByVal Value As Boolean)
                If m_TextVisible <> Value Then
                    m_TextVisible = Value
                    RaiseEvent PanelPropertyChanged(PanelChangedEvents.TextVisibleChanged)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Kept in step with the list position by the panel collection.
        ''' </summary>
        Friend Property Index() As Integer
            Get
                Return m_Index
            End Get
            Set(ByVal Value As Integer)
                m_Index = Value
            End Set
        End Property

#End Region ' Public properties

#Region " Public Methods "

        ''' <summary>
        ''' Skips the reload when the index is unchanged, so setting the same state raises no
        ''' StateChanged.
        ''' </summary>
        Public Sub SetState(ByVal aStateIndex As Integer)
            If m_State <> aStateIndex Then
                ChangeState(aStateIndex)
            End If
        End Sub

        ''' <summary>
        ''' Forces the reload even when the index equals m_State; on a new panel m_State is already
        ''' 0, so SetState(0) would leave Text, ToolTipText and Icon empty.
        ''' </summary>
        Friend Sub InitializeState(ByVal aStateIndex As Integer)
            ChangeState(aStateIndex)
        End Sub

        ''' <summary>
        ''' For an animated state GetConfiguredIcon returns the other frame on each call, so
        ''' repeated calls flip between the two icons; a state with one icon returns the same
        ''' reference and raises nothing, while a static pair is rebuilt as a new Icon each call and
        ''' so always counts as changed.
        ''' </summary>
        Friend Sub ChangeAnimatedIcon()
            Dim myIcon As System.Drawing.Icon = GetConfiguredIcon(m_State)
            If m_Icon IsNot myIcon Then
                m_Icon = myIcon
                RaiseEvent PanelPropertyChanged(PanelChangedEvents.IconChanged)
            End If
        End Sub

        ''' <summary>
        ''' Doubles the image width if any configured state shows two static icons side by side,
        ''' then adds the text width when text is shown. Example: 16 and 100 with such a state give
        ''' 32 + 100 = 132; with text hidden, 32; with only single or animated icons, 116.
        ''' </summary>
        Friend Sub SetMinWidth(ByVal aDefaultImageWidth As Integer, ByVal aDefaultTextWidth As Integer)
            Dim myMinWidth As Integer = aDefaultImageWidth
            For Each myState As CState In Me.ConfiguredStates
                If myState.Icon(CState.Icons.Icon2) IsNot Nothing AndAlso myState.AnimatedIcon = False Then
                    myMinWidth = myMinWidth * 2
                    Exit For
                End If
            Next
            If m_TextVisible = True Then
                myMinWidth = myMinWidth + aDefaultTextWidth
            End If
            ' MinWidthChanged fires only when the computed width differs from the stored one.
            If m_MinWidth <> myMinWidth Then
                m_MinWidth = myMinWidth
                RaiseEvent PanelPropertyChanged(PanelChangedEvents.MinWidthChanged)
            End If
        End Sub

#End Region ' Public Methods

#Region " Private methods "

        ''' <summary>
        ''' An index outside the configured states throws from the collection indexer before any
        ''' field but m_State is changed.
        ''' </summary>
        Private Sub ChangeState(ByVal aNewStateIndex As Integer)
            m_State = aNewStateIndex
            m_Text = m_ConfiguredStates(m_State).Text
            m_ToolTipText = m_ConfiguredStates(m_State).ToolTipText
            ' GetConfiguredIcon reads the old m_Icon to choose the next animation frame, so m_Icon
            ' must be assigned after the call.
            m_Icon = GetConfiguredIcon(m_State)
            RaiseEvent StateChanged()
        End Sub

        ''' <summary>
        ''' Returns the first icon unless both icons are set. If both are set, a static state gets a
        ''' new composite icon and an animated state gets whichever icon is not currently shown.
        ''' </summary>
        Private Function GetConfiguredIcon(ByVal aStateIndex As Integer) As System.Drawing.Icon
            Dim myIcon1 As System.Drawing.Icon = m_ConfiguredStates(aStateIndex).Icon
            Dim myIcon2 As System.Drawing.Icon = m_ConfiguredStates(aStateIndex).Icon(CState.Icons.Icon2)
            Dim myRet As System.Drawing.Icon = myIcon1
            If myIcon2 IsNot Nothing AndAlso myIcon1 IsNot Nothing Then
                If m_ConfiguredStates(aStateIndex).AnimatedIcon = False Then
                    ' Icons sit side by side on a bitmap as wide as both and as tall as the first;
                    ' two 16x16 icons give a 32x16 bitmap, and a taller second icon is cut to the
                    ' first icon's height.
                    Dim myBitmap As New Bitmap(myIcon1.Width + myIcon2.Width, myIcon1.Height)
                    Dim myCanvas As Graphics = System.Drawing.Graphics.FromImage(myBitmap)
                    Dim myMaskIcon As Icon
                    Dim myRegionIcon1 As New Rectangle(New Point(0, 0), myIcon1.Size)
                    Dim myRegionIcon2 As New Rectangle(New Point(myIcon1.Width, 0), myIcon2.Size)

                    myBitmap.MakeTransparent()
                    myCanvas.DrawIconUnstretched(myIcon1, myRegionIcon1)
                    myCanvas.DrawIconUnstretched(myIcon2, myRegionIcon2)

                    ' GetHicon creates a native handle; a second Icon is built from it so that the
                    ' handle can be destroyed right away.
                    myMaskIcon = System.Drawing.Icon.FromHandle(myBitmap.GetHicon)
                    If myMaskIcon IsNot Nothing Then
                        myRet = New System.Drawing.Icon(myMaskIcon, myMaskIcon.Size)
                        DestroyIcon(myMaskIcon.Handle)
                    End If
                    myCanvas.Dispose()
                    myBitmap.Dispose()
                Else
                    ' Starting from any icon other than the first, the result is the first icon,
                    ' so a fresh state begins on icon 1 and then alternates.
                    If m_Icon Is myIcon1 Then
                        myRet = myIcon2
                    Else
                        myRet = myIcon1
                    End If
                End If
            End If
            Return myRet
        End Function

#End Region ' Private methods

#Region " Public methods "

        ''' <summary>
        ''' Copies text, tooltip and icons from each given state into the configured state found by
        ''' using its State value as a position. This works only when configured states are stored
        ''' at the positions equal to their State values; a value past the end throws.
        ''' </summary>
        Public Sub UpdateConfiguredStates(ByVal aNewStates As CStatesCollection)
            For Each myState As CState In aNewStates
                ' Reading through the indexer makes this state the one the collection listens to,
                ' so the setters below reach m_ConfiguredStates_StatePropertyChanged and update
                ' the panel when this state is current.
                Dim myCurState As CState = ConfiguredStates(myState.State)
                myCurState.Text = myState.Text
                If myCurState.Text IsNot Nothing Then
                    ' Keeps the longest text across calls. Example: after texts of length 5 and 8,
                    ' a later text of length 6 leaves the 8-character text and its state in place.
                    If myCurState.Text.Length > Me.m_LongestText.Length Then
                        Me.m_LongestText = myCurState.Text
                        Me.m_LongestTextState = myState.State
                    End If
                End If
                myCurState.ToolTipText = myState.ToolTipText
                myCurState.Icon = myState.Icon
                ' SetIcon stores the animated flag only when the second icon reference changes;
                ' the same icon with a different flag leaves the old flag.
                myCurState.SetIcon(myState.Icon(CState.Icons.Icon2), CState.Icons.Icon2, myState.AnimatedIcon)
                myCurState.State = myState.State
            Next
        End Sub

#End Region ' Public methods

#Region " Events of configured states "

        ''' <summary>
        ''' Reacts only when the changed state is the current one; the changed value is copied into
        ''' the panel field before the matching PanelPropertyChanged is raised.
        ''' </summary>
        Private Sub m_ConfiguredStates_StatePropertyChanged(ByVal stateIndex As Integer, ByVal stateChanged As CState.StateChangedEvents) Handles m_ConfiguredStates.StatePropertyChanged
            If Me.State = stateIndex Then
                Select Case stateChanged
                    Case CState.StateChangedEvents.IconChanged
                        ' The icon is rebuilt from the state's icons and not taken directly, so a
                        ' static pair is joined again.
                        m_Icon = GetConfiguredIcon(stateIndex)
                        RaiseEvent PanelPropertyChanged(PanelChangedEvents.IconChanged)
                    Case CState.StateChangedEvents.TextChanged
                        m_Text = m_ConfiguredStates.Item(stateIndex).Text
                        RaiseEvent PanelPropertyChanged(PanelChangedEvents.TextChanged)
                    Case CState.StateChangedEvents.ToolTipTextChanged
                        m_ToolTipText = m_ConfiguredStates.Item(stateIndex).ToolTipText
                        RaiseEvent PanelPropertyChanged(PanelChangedEvents.ToolTipTextChanged)
                End Select
            End If
        End Sub

#End Region ' Events of configured states

#Region " Constants "

        ''' <summary>
        ''' Kinds of change carried by PanelPropertyChanged.
        ''' </summary>
        Friend Enum PanelChangedEvents
            IconChanged
            TextChanged
            TextVisibleChanged
            ToolTipTextChanged
            MinWidthChanged
        End Enum

#End Region ' Constants

#Region " ICloneable Members "

        ''' <summary>
        ''' Builds a new panel of the same type with cloned states, then selects the source's state
        ''' index on it; Index, TextVisible and the width and longest-text fields keep their
        ''' defaults.
        ''' </summary>
        Private Function DeepClone() As Object Implements System.ICloneable.Clone
            Dim myClone As New CPanel(m_PanelType)
            myClone.ConfiguredStates = CType(Me.ConfiguredStates.Clone, CStatesCollection)
            myClone.SetState(Me.State)
            Return myClone
        End Function

        ''' <summary>
        ''' Typed wrapper over the ICloneable implementation so callers get a CPanel without
        ''' casting.
        ''' </summary>
        Public Function Clone() As CPanel
            Return CType(Me.DeepClone, CPanel)
        End Function

#End Region ' ICloneable Members

    End Class

#Region " Derived Classes "

    ''' <summary>
    ''' State for instance data sets.
    ''' </summary>
    Public Class CInstanceDataSetState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CInstanceDataSetState">CInstanceDataSetState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State; the Integer State property converts to and from it.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Integer view used by the base class and by the panel; setting a value that the
        ''' enumeration does not define throws InvalidEnumArgumentException.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Typed access that sets any value without the check done by State.
        ''' </summary>
        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates)
                If m_State <> Value Then
                    m_State = Value
                End If
            End Set
        End Property

#End Region ' Public properites

        ''' <summary>
        ''' Used by CState.Clone to make an instance of this same type carrying the source's State;
        ''' Clone copies the remaining values.
        ''' </summary>
        Protected Overrides Function Create(ByVal aState As CState) As CState
            Dim myClone As New CInstanceDataSetState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

    ''' <summary>
    ''' State for direct mode commands.
    ''' </summary>
    Public Class CDirectModeState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CDirectModeState">CDirectModeState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As DirectModeStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Undefined enumeration values throw InvalidEnumArgumentException; defined ones go through
        ''' StateByEnum.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(DirectModeStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(DirectModeStates))
                Else
                    Me.StateByEnum = CType(Value, DirectModeStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As DirectModeStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As DirectModeStates)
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
            Dim myClone As New CDirectModeState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

    ''' <summary>
    ''' State for device diagnosis.
    ''' </summary>
    Public Class CDeviceDiagnosisState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CDeviceDiagnosisState">CDeviceDiagnosisState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Undefined enumeration values throw InvalidEnumArgumentException; defined ones go through
        ''' StateByEnum.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.DeviceDiagnosisStates)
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
            Dim myClone As New CDeviceDiagnosisState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

    ''' <summary>
    ''' State for data source.
    ''' </summary>
    Public Class CDataSourceState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CDataSourceState">CDataSourceState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Undefined enumeration values throw InvalidEnumArgumentException; defined ones go through
        ''' StateByEnum.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates)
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
            Dim myClone As New CDataSourceState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

    ''' <summary>
    ''' State for connections.
    ''' </summary>
    Public Class CConnectionState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CConnectionState">CConnectionState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Undefined enumeration values throw InvalidEnumArgumentException; defined ones go through
        ''' StateByEnum.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates)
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
            Dim myClone As New CConnectionState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

    ''' <summary>
    ''' State for communication in progress.
    ''' </summary>
    Public Class CCommunicationInProgressState
        Inherits CState

#Region " Instance constructor "

        ''' <summary>
        ''' Creates a new instance of the <see cref="CCommunicationInProgressState">CCommunicationInProgressState</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region ' Instance constructor

#Region " Private members "

        ''' <summary>
        ''' Typed backing for State, converted by the Integer State property.
        ''' </summary>
        Private m_State As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates

#End Region ' Private members

#Region " Public properites "

        ''' <summary>
        ''' Undefined enumeration values throw InvalidEnumArgumentException; defined ones go through
        ''' StateByEnum.
        ''' </summary>
        Public Overrides Property State() As Integer
            Get
                Return CInt(Me.StateByEnum)
            End Get
            Set(ByVal Value As Integer)
                If [Enum].IsDefined(GetType(MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates), Value) = False Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Value", Value, GetType(MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates))
                Else
                    Me.StateByEnum = CType(Value, MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates)
                End If
            End Set
        End Property

        Public Property StateByEnum() As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates
            Get
                Return m_State
            End Get
            Set(ByVal Value As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates)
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
            Dim myClone As New CCommunicationInProgressState
            myClone.State = aState.State
            Return myClone
        End Function

    End Class

#End Region ' Derived Classes

End Namespace
