' Hosts one data control inside a bordered panel and overlays it with an error label that sizes
' itself to its text. The hosted control is either a CSimpleParametersView grid or an external
' IGUIDataControl. CApplPanel passes close, validate and update calls, and changes to
' communication, language, lock and enable state, to whichever of the two was set up; most of
' these calls return True when nothing is hosted. CMsgLabel resizes itself whenever its text
' changes, and the panel re-centers it on every layout pass. CApplAreaEventData carries an event
' id together with a parameter, node, new value or image-list snapshot, depending on which
' constructor built it.
Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports RENLENIX.GUI.ParameterGrid

Imports MIDETRA.DTM.GUI.Interface

Namespace ApplicationArea
Partial Public Class CMsgLabel
    ''' <summary>
    ''' Last measured size of Text, refreshed on every TextChanged and used to size the client area.
    ''' </summary>
    Private m_TextSizeF As SizeF

#Region " Public Methods "
    ''' <summary>
    ''' Runs the parameterless constructor first, so the label starts hidden, and then registers
    ''' with the container so the label is disposed with it.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Runs after InitializeComponent so the hidden default wins over any designer setting.
        PostInitializeComponent()
    End Sub 'New

    Private Sub PostInitializeComponent()
        ' Set Default Values
        Visible = False
    End Sub

    ''' <summary>
    ''' Setting Text fires TextChanged, which resizes the label before it becomes visible; the
    ''' owning panel centers it on its next layout.
    ''' </summary>
    Public Sub ShowErrorMessage(ByVal aErrorMessage As String)
        Text = aErrorMessage
        ForeColor = Color.Red
        Visible = True
    End Sub

    ''' <summary>
    ''' Clearing Text also goes through TextChanged, so the size is recomputed even while the label
    ''' is hidden.
    ''' </summary>
    Public Sub DeleteErrorMessage()
        Text = ""
        Visible = False
    End Sub
#End Region

    ''' <summary>
    ''' Client area becomes the measured text size plus one pixel each way, rounded by CType; for
    ''' example a width of 57.4 gives 58.4, which becomes 58. Measuring is skipped while the label
    ''' has no parent, but the Graphics object is still created and disposed.
    ''' </summary>
    Private Sub CMsgLabel_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.TextChanged
        Dim gfx As Graphics
        gfx = Me.CreateGraphics

        If Not (Me.Parent Is Nothing) Then
            m_TextSizeF = gfx.MeasureString(Me.Text, Me.Font)
            Me.ClientSize = New System.Drawing.Size(CType(m_TextSizeF.Width + 1, Integer), CType(m_TextSizeF.Height + 1, Integer))
        End If

        gfx.Dispose()
    End Sub
End Class

Partial Public Class CApplPanel

    Private Const cUpdate As String = "Update"
    Private Const cCyclicUpdate As String = "CyclicUpdate"

    ''' <summary>
    ''' Created and added to Controls by the parameterless constructor, so every panel has one,
    ''' hidden until ShowErrorMessage is called.
    ''' </summary>
    Private m_MessageLabel As CMsgLabel

#Region " Private Members "
    ''' <summary>
    ''' Hosted form control, docked to fill the panel; WithEvents lets its Disposed event reach
    ''' m_ContainedControl_Disposed.
    ''' </summary>
    Private WithEvents m_ContainedControl As Control
    ''' <summary>
    ''' Set only when the hosted control is not external, while the next field is set only when it
    ''' is, so at most one of the two is non-null; each dispatcher checks the external one first.
    ''' </summary>
    Private WithEvents m_ContainedParameterGrid As CSimpleParametersView
    Private m_ContainedIExternGUIControl As IGUIDataControl

    Private m_CommunicationSet As Boolean
    Private m_Language As Integer
    Private m_Locked As Boolean
    Private m_UserLevel As Integer
    ''' <summary>
    ''' When set, m_ContainedControl_Disposed does not dispose the panel.
    ''' </summary>
    Private m_Disposing As Boolean
#End Region

#Region " Public Methods "
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

        ' Create the label for messages
        m_MessageLabel = New CMsgLabel
        Controls.Add(m_MessageLabel)
    End Sub 'New

    ''' <summary>
    ''' Calls the parameterless constructor first, so the message label exists and sits in Controls
    ''' before the hosted control is added.
    ''' </summary>
    Public Sub New(ByVal aContainedControl As IGUIDataControl, ByVal aBorderStyle As BorderStyle)
        MyClass.New()
        PostInitializeComponent(aContainedControl, aBorderStyle)
    End Sub

    ''' <summary>
    ''' A Nothing control leaves the panel empty and also skips the border style. For a non-external
    ''' control, CType throws InvalidCastException unless FormControl is a CSimpleParametersView.
    ''' The panel keeps its width and takes its height from the hosted control.
    ''' </summary>
    Private Sub PostInitializeComponent(ByVal aContainedControl As IGUIDataControl, _
                                        ByVal aBorderStyle As BorderStyle)

        If aContainedControl Is Nothing Then
            Exit Sub
        End If

        If Not aContainedControl.IsExternal Then
            m_ContainedParameterGrid = CType(aContainedControl.FormControl, CSimpleParametersView)
        Else
            m_ContainedIExternGUIControl = aContainedControl
        End If
        m_ContainedControl = aContainedControl.FormControl
        If Not m_ContainedControl Is Nothing Then
            m_ContainedControl.Dock = DockStyle.Fill
            Controls.Add(m_ContainedControl)
            ClientSize = New Size(Width, m_ContainedControl.Height)
        End If

        Me.BorderStyle = aBorderStyle
    End Sub

    ''' <summary>
    ''' Centers the visible label in the client area, clamping at zero. For example, a 200x100 panel
    ''' and a 60x20 label give (70,40), while a 250-wide label gets x = 0.
    ''' </summary>
    Private Sub UpdateMsgLabelSize()
        Dim x, y As Integer
        If m_MessageLabel Is Nothing Then Exit Sub
        If Not m_MessageLabel.Visible Then Exit Sub

        x = (Me.ClientSize.Width - m_MessageLabel.Size.Width) \ 2
        y = (Me.ClientSize.Height - m_MessageLabel.Size.Height) \ 2
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        m_MessageLabel.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' External control: unlocking re-enables it only if this panel's Enabled is True, and locking
    ''' disables it. Grid: unlocking leaves it locked while the panel is disabled.
    ''' </summary>
    Private Sub UpdateLocked(ByVal aLocked As Boolean)
        If Not m_ContainedIExternGUIControl Is Nothing Then
            If m_ContainedControl Is Nothing Then Exit Sub
            If Not aLocked Then
                m_ContainedControl.Enabled = Enabled And Not aLocked
            Else
                m_ContainedControl.Enabled = False
            End If
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                If Not aLocked Then
                    m_ContainedParameterGrid.Locked = Not Enabled Or aLocked
                Else
                    m_ContainedParameterGrid.Locked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Affects only the grid; an external control ignores enable changes. Enabling still leaves the
    ''' grid locked if m_Locked is set.
    ''' </summary>
    Private Sub UpdateEnabled(ByVal aEnabled As Boolean)
        If m_ContainedIExternGUIControl Is Nothing Then
            If Not m_ContainedParameterGrid Is Nothing Then
                If aEnabled Then
                    m_ContainedParameterGrid.Locked = Not aEnabled Or m_Locked
                Else
                    m_ContainedParameterGrid.Locked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the hosted control's Close result, or True when nothing is hosted. An exception
    ''' disposes the hosted control, shows the message and returns False. Disposing it can dispose
    ''' this panel and its label through the Disposed handler, so the label's IsDisposed check
    ''' matters.
    ''' </summary>
    Public Function Close() As Boolean
        If Not m_ContainedIExternGUIControl Is Nothing Then
            Try
                Close = m_ContainedIExternGUIControl.Close()
            Catch ex As Exception
                ' dispose contained control because of serious error
                If Not m_ContainedControl Is Nothing AndAlso Not m_ContainedControl.IsDisposed Then
                    m_ContainedControl.Dispose()
                End If
                ' show error in user control too because of unknown exceptions 
                If Not m_MessageLabel Is Nothing AndAlso Not m_MessageLabel.IsDisposed Then
                    m_MessageLabel.ShowErrorMessage(ex.Message)
                End If
            End Try
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                Try
                    Close = m_ContainedParameterGrid.Close()
                Catch ex As Exception
                    ' dispose contained control because of serious error
                    If Not m_ContainedControl Is Nothing AndAlso Not m_ContainedControl.IsDisposed Then
                        m_ContainedControl.Dispose()
                    End If
                    ' show error in user control too because of unknown exceptions 
                    If Not m_MessageLabel Is Nothing AndAlso Not m_MessageLabel.IsDisposed Then
                        m_MessageLabel.ShowErrorMessage(ex.Message)
                    End If
                End Try
            Else
                Close = True
            End If
        End If
    End Function

    ''' <summary>
    ''' External controls always count as valid; only the grid is asked, with False passed to
    ''' ValidateParameters.
    ''' </summary>
    Public Function ValidateParameters() As Boolean
        If Not m_ContainedIExternGUIControl Is Nothing Then
            ValidateParameters = True
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                ValidateParameters = m_ContainedParameterGrid.ValidateParameters(False)
            Else
                ValidateParameters = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Always returns True; the external control receives UpdateDataAction.Update and the grid
    ''' refreshes its node items.
    ''' </summary>
    Public Function UpdateNodeItems() As Boolean
        If Not m_ContainedIExternGUIControl Is Nothing Then
            m_ContainedIExternGUIControl.UpdateData(UpdateDataAction.[Update])
            UpdateNodeItems = True
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                m_ContainedParameterGrid.UpdateNodeItems()
                UpdateNodeItems = True
            Else
                UpdateNodeItems = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Only the grid receives item-state updates; external controls just get True.
    ''' </summary>
    Public Function UpdateNodeItemStates(ByVal aCyclicUpdate As Boolean) As Boolean
        If Not m_ContainedIExternGUIControl Is Nothing Then
            UpdateNodeItemStates = True
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                m_ContainedParameterGrid.UpdateNodeItemStates(aCyclicUpdate)
                UpdateNodeItemStates = True
            Else
                UpdateNodeItemStates = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Again grid-only; the result is True in every case.
    ''' </summary>
    Public Function UpdateParameterActionDone() As Boolean
        If Not m_ContainedIExternGUIControl Is Nothing Then
            UpdateParameterActionDone = True
        Else
            If Not m_ContainedParameterGrid Is Nothing Then
                m_ContainedParameterGrid.UpdateParameterActionDone()
                UpdateParameterActionDone = True
            Else
                UpdateParameterActionDone = True
            End If
        End If
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' Acts only on a real change. The external control is sent CommunicationReady whether the new
    ''' value is True or False, while the grid receives the value itself.
    ''' </summary>
    Public Property CommunicationSet() As Boolean
        Get
            CommunicationSet = m_CommunicationSet
        End Get
        Set(ByVal Value As Boolean)
            If m_CommunicationSet = Value Then
                Exit Property
            End If

            m_CommunicationSet = Value
            If Not m_ContainedIExternGUIControl Is Nothing Then
                m_ContainedIExternGUIControl.UpdateData(UpdateDataAction.CommunicationReady)
            Else
                If Not m_ContainedParameterGrid Is Nothing Then
                    m_ContainedParameterGrid.CommunicationSet = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Value is a culture identifier; for the external control it is turned into a three-letter ISO
    ''' name, for example 1031 gives "deu". An unknown identifier makes CultureInfo throw after
    ''' m_Language has already been changed.
    ''' </summary>
    Public Property Language() As Integer
        Get
            Language = m_Language
        End Get
        Set(ByVal Value As Integer)
            If m_Language = Value Then
                Exit Property
            End If

            m_Language = Value
            If Not m_ContainedIExternGUIControl Is Nothing Then
                Dim LangInfo As New System.Globalization.CultureInfo(Value)
                m_ContainedIExternGUIControl.SetLanguage(LangInfo.ThreeLetterISOLanguageName)
            Else
                If Not m_ContainedParameterGrid Is Nothing Then
                    m_ContainedParameterGrid.Language = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Acts only on a real change and applies the new state through UpdateLocked.
    ''' </summary>
    Public Property Locked() As Boolean
        Get
            Locked = m_Locked
        End Get
        Set(ByVal Value As Boolean)
            If m_Locked = Value Then
                Exit Property
            End If

            m_Locked = Value
            UpdateLocked(Value)
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; nothing in this class passes it on.
    ''' </summary>
    Public Property UserLevel() As Integer
        Get
            UserLevel = m_UserLevel
        End Get
        Set(ByVal Value As Integer)
            If m_UserLevel = Value Then
                Exit Property
            End If

            m_UserLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Overloads this class's own Enabled over Control.Enabled, so the base control's enabled state
    ''' is left alone; the value reaches only the grid through UpdateEnabled.
    ''' </summary>
    Public Overloads Property Enabled() As Boolean
        Get
            Enabled = m_Enabled
        End Get

        Set(ByVal Value As Boolean)
            If m_Enabled = Value Then
                Exit Property
            End If

            m_Enabled = Value
            UpdateEnabled(Value)
        End Set
    End Property
    ''' <summary>
    ''' Starts True, so a new panel counts as enabled until the property is set.
    ''' </summary>
    Private m_Enabled As Boolean = True

    ''' <summary>
    ''' Content serialization lets the designer write out the label's own properties.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property MessageLabel() As CMsgLabel
        Get
            MessageLabel = m_MessageLabel
        End Get
    End Property

    ''' <summary>
    ''' Returns the external control first, then the grid, else Nothing.
    ''' </summary>
    Public ReadOnly Property IGUIDataControl() As IGUIDataControl
        Get
            If Not m_ContainedIExternGUIControl Is Nothing Then
                Return m_ContainedIExternGUIControl
            End If
            If Not m_ContainedParameterGrid Is Nothing Then
                Return m_ContainedParameterGrid
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the hosted control's TabStop; with nothing hosted it reads False and
    ''' ignores writes.
    ''' </summary>
    Public Property TabStop() As Boolean
        Get
            If m_ContainedControl Is Nothing Then
                Return False
            End If
            TabStop = m_ContainedControl.TabStop
        End Get
        Set(ByVal Value As Boolean)
            If m_ContainedControl Is Nothing Then
                Return
            End If
            If Not (Value = m_ContainedControl.TabStop) Then
                m_ContainedControl.TabStop = Value
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Keeps the hosted control's background in step with the panel.
    ''' </summary>
    Private Sub CApplPanel_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
        If m_ContainedControl Is Nothing Then
            Exit Sub
        End If

        m_ContainedControl.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' Passes font changes on to the hosted control.
    ''' </summary>
    Private Sub CApplPanel_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
        If m_ContainedControl Is Nothing Then
            Exit Sub
        End If

        m_ContainedControl.Font = Me.Font
    End Sub

    ''' <summary>
    ''' Re-centers the message label after every resize or layout change.
    ''' </summary>
    Private Sub CApplPanel_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        UpdateMsgLabelSize()
    End Sub

    ''' <summary>
    ''' When the hosted control is disposed, for example by Close after an error, the panel disposes
    ''' itself unless m_Disposing is set.
    ''' </summary>
    Private Sub m_ContainedControl_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles m_ContainedControl.Disposed
        If Not m_Disposing Then
            Dispose()
        End If
    End Sub
End Class

''' <summary>
''' Event payload: each constructor fills only its own fields, and the rest stay Nothing or False.
''' </summary>
Public Class CApplAreaEventData
    Inherits CCommonGUIEventData
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea

    Private m_ValueImageList As Hashtable
    Private m_ParameterImageList As Hashtable
    Private m_ShowInvisibleParameter As Boolean
    Private m_bOnlineMode As Boolean
    Private m_Parameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter
    Private m_Node As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode
    Private m_NewValue As String

    Public Sub New(ByVal aEventId As Integer)
        MyBase.New(aEventId)
    End Sub

    Public Sub New(ByVal aEventId As Integer, ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter)
        MyClass.New(aEventId)

        m_Parameter = aParameter
    End Sub

    Public Sub New(ByVal aEventId As Integer, ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode)
        MyClass.New(aEventId)

        m_Node = aNode
    End Sub

    ''' <summary>
    ''' Copies the given area's image-list references and invisible-parameter flag;
    ''' aIGuiApplicationArea must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal aEventId As Integer, ByVal aIGuiApplicationArea As MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea, ByVal abOnlineMode As Boolean)
        MyClass.New(aEventId)

        m_ValueImageList = aIGuiApplicationArea.ValueImageList
        m_ParameterImageList = aIGuiApplicationArea.ParameterImageList
        m_ShowInvisibleParameter = aIGuiApplicationArea.ShowInvisibleParameter
        m_bOnlineMode = abOnlineMode
    End Sub

    Public Sub New(ByVal aEventId As Integer, ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter, ByVal aNewValue As String)
        MyClass.New(aEventId)

        m_Parameter = aParameter
        m_NewValue = aNewValue
    End Sub

    ''' <summary>
    ''' These three implementations let the event data stand in wherever an IGUIApplicationArea is
    ''' expected.
    ''' </summary>
    Public ReadOnly Property ValueImageList() As Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ValueImageList
        Get
            Return m_ValueImageList
        End Get
    End Property

    Public ReadOnly Property ParameterImageList() As Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ParameterImageList
        Get
            Return m_ParameterImageList
        End Get
    End Property

    Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ShowInvisibleParameter
        Get
            Return m_ShowInvisibleParameter
        End Get
    End Property

    Public ReadOnly Property Parameter() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter
        Get
            Return m_Parameter
        End Get
    End Property

    Public ReadOnly Property Node() As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode
        Get
            Return m_Node
        End Get
    End Property

    Public ReadOnly Property NewValue() As String
        Get
            Return m_NewValue
        End Get
    End Property

    Public ReadOnly Property OnlineMode() As Boolean
        Get
            Return m_bOnlineMode
        End Get
    End Property
End Class
End Namespace
