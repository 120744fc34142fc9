' Arranges a variable number of CParameterArea child controls in a vertical stack and keeps their
' settings and column widths consistent. Changing ParameterAreaCount runs
' InitializeDynamicComponents, which disposes surplus areas or appends new ones, copies the stored
' settings into each new area and positions it by its index. Setters of shared settings store the
' value in a field and push it to every existing area, so areas created later start with the same
' value. The label, value and unit columns are each sized to the widest required text across all
' areas, clamped between the minimum and maximum widths, and this control's width follows the
' first area. These widths are recomputed on load, after every count change, and whenever an area
' raises a label, value or unit change event; the container's own back color is chosen from
' Connected and ContinuousRefresh.
Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports MIDETRA.DTM.GUI.Services

''' <summary>Control which contains several parameter areas.</summary>
''' <remarks>This class does not work properly with System.ComponentModel.DesignModel.PropertyGridView of VisualStudio 2003.
''' Their is a bug concerning the update by double click of some property of type Color or Font for sub properties of components (e.g.: ParameterArea).</remarks>
<TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Public Class CParametersArea
    Inherits System.Windows.Forms.UserControl

#Region "Declaration"
    ''' <summary>
    ''' Lower bound applied by AdjustParameterPartWidth to each label, value and unit column, so a
    ''' column whose texts are all empty or very short still gets 20 pixels.
    ''' </summary>
    Private c_MinTextWidth As Integer = 20 'Minimum width for the texts in the parameter areas
    ''' <summary>
    ''' Upper bound for the same columns; a text measuring wider is cut to this width, e.g. a widest
    ''' measured text of 250.7 gives 200.
    ''' </summary>
    Private c_MaxTextWidth As Integer = 200 'Maximum width for the texts in the parameter areas

    'Areas
    ''' <summary>Content the parameter areas within the parameters area.</summary>
    Private m_ParameterArea(-1) As CParameterArea 'actually the max is undefined

    ''' <summary>Values for the properties of each parameter area property value.
    ''' The parameters will have the values of this property which cause to control the value.</summary>
    Private m_ParameterAreaBackColor As System.Drawing.Color = System.Drawing.SystemColors.Control
    ''' <summary>
    ''' The fore colors are kept here so that areas created later by InitializeDynamicComponents
    ''' start with the current values; the setters also push changes to the existing areas.
    ''' </summary>
    Private m_ParameterAreaForeColorConnected As System.Drawing.Color = System.Drawing.SystemColors.ControlText
    Private m_ParameterAreaForeColorContinuousRefresh As System.Drawing.Color = System.Drawing.SystemColors.ControlText
    Private m_ParameterAreaForeColorDisconnected As System.Drawing.Color = System.Drawing.SystemColors.ControlText
    Private m_ParameterAreaForeColorUpdate As System.Drawing.Color = System.Drawing.SystemColors.ControlText
    ''' <summary>
    ''' Margin in pixels around each area: the left and right inset in SetParameterBounds, part of
    ''' the vertical row pitch, and added twice to the first area's required width to get this
    ''' control's width.
    ''' </summary>
    Private m_ParameterAreaSpace As Integer = 2
    ''' <summary>
    ''' Nominal row height; SetParameterBounds gives each area this value plus the space as its
    ''' height, e.g. 17 + 2 = 19 pixels.
    ''' </summary>
    Private m_ParameterAreaHeight As Integer = 17

    'BackColor 
    Private m_Connected As Boolean
    ''' <summary>
    ''' Together with m_Connected, selects the container's back color in UpdateBackColor, and is
    ''' copied to every area.
    ''' </summary>
    Private m_ContinuousRefresh As Boolean
    ''' <summary>
    ''' Used when connected but not continuously refreshing.
    ''' </summary>
    Private m_BackColorConnected As System.Drawing.Color = Control.DefaultBackColor
    ''' <summary>
    ''' Takes effect only while m_Connected is also True.
    ''' </summary>
    Private m_BackColorContinuousRefresh As System.Drawing.Color = Control.DefaultBackColor
    ''' <summary>
    ''' Used whenever m_Connected is False, whatever m_ContinuousRefresh holds.
    ''' </summary>
    Private m_BackColorDisconnected As System.Drawing.Color = Control.DefaultBackColor

    'DefaultValue
    Private m_DisconnectedDefaultValue As String = String.Empty

    'Value from date
    Private m_PromptValueFromDate As String = "As of "

    'ToolTip
    Private m_DisplayToolTip As Boolean = True

    'Loading
    Private m_IsLoaded As Boolean 'True, if the components of this control were initialized, else False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates the control with one area; the array starts empty, so setting the count to 1 differs
    ''' from the current length and runs InitializeDynamicComponents.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        Me.ParameterAreaCount = 1


    End Sub


    ''' <summary>
    ''' Creates the control with the given number of areas; a negative count makes
    ''' InitializeDynamicComponents throw IndexOutOfRangeException.
    ''' </summary>
    Public Sub New(ByVal parameterCount As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' A count of 0 makes no change, because the array already has length 0 and the setter only
        ' acts on a different value.
        Me.ParameterAreaCount = parameterCount
    End Sub

#End Region

#Region "Initialize DynamicComponents"
    ''' <summary>
    ''' Resizes the set of areas to newParameterCount: surplus areas at the end are detached and
    ''' disposed, new areas are appended and initialized from the stored settings, and existing
    ''' areas keep their state. Afterwards all column widths and this control's width are
    ''' recomputed.
    ''' </summary>
    Private Sub InitializeDynamicComponents(ByVal newParameterCount As Integer)
        Dim oldParameterCount As Integer
        Dim index As Integer

        'Check parameter
        If (newParameterCount < 0) Then
            Throw New IndexOutOfRangeException("Count must be >= 0 !")
        End If

        'Destroy redundant ParameterArea
        oldParameterCount = m_ParameterArea.Length
        ' Runs only when shrinking; going from 3 to 1, indexes 2 and then 1 are removed, in
        ' reverse order.
        If Not m_ParameterArea Is Nothing AndAlso oldParameterCount - newParameterCount > 0 Then
            For index = oldParameterCount - 1 To newParameterCount Step -1
                ' Removing the area from Controls raises ControlRemoved, which detaches this
                ' control's handlers before the area is disposed.
                Me.Controls.Remove(m_ParameterArea(index))
                m_ParameterArea(index).Dispose()
            Next
            ' Nulls the slots of the disposed areas before the array is shortened.
            Array.Clear(m_ParameterArea, newParameterCount, oldParameterCount - newParameterCount)
        End If


        'Add new ParameterArea
        ReDim Preserve m_ParameterArea(newParameterCount - 1)

        ' The ReDim Preserve above keeps existing elements and shortens or extends the array, and
        ' a count of 0 gives bounds (-1), an empty array. This loop runs only when growing, from
        ' the old length up to the new last index; e.g. going from 1 to 3 creates indexes 1 and 2.
        For index = oldParameterCount To newParameterCount - 1
            m_ParameterArea(index) = New CParameterArea()

            ' Adding raises ControlAdded, which subscribes to the new area's LabelChanged,
            ' ValueChanged and UnitChanged events; positioning follows, based on this control's
            ' client width.
            Me.Controls.Add(m_ParameterArea(index))
            SetParameterBounds(m_ParameterArea(index), index)

            'Initialize ParameterArea
            'DefaultValue
            m_ParameterArea(index).DisconnectedDefaultValue = m_DisconnectedDefaultValue

            'BackColor
            m_ParameterArea(index).ContinuousRefresh = m_ContinuousRefresh
            ' Connection state and colors come from this control's fields, so a new area matches
            ' the areas already present.
            m_ParameterArea(index).Connected = m_Connected
            m_ParameterArea(index).BackColor = Me.ParameterAreaBackColor

            'ForeColor
            m_ParameterArea(index).ForeColorConnected = Me.ParameterAreaForeColorConnected
            m_ParameterArea(index).ForeColorContinuousRefresh = Me.ParameterAreaForeColorContinuousRefresh
            m_ParameterArea(index).ForeColorDisconnected = Me.ParameterAreaForeColorDisconnected
            m_ParameterArea(index).ForeColorUpdate = Me.ParameterAreaForeColorUpdate

            'Value of date
            m_ParameterArea(index).PromptValueFromDate = m_PromptValueFromDate

            'ToolTip
            m_ParameterArea(index).DisplayToolTip = m_DisplayToolTip

        Next
        ' Runs even when only shrinking, so the columns are resized to the widest texts of the
        ' remaining areas.
        AdjustParametersArea()


    End Sub

#End Region

#Region "SyncProperties"
    ''' <summary>
    ''' Pushes the new connection state to every existing area, skipping empty slots, then
    ''' recomputes this control's own back color.
    ''' </summary>
    Private Sub OnConnectedChanged()
        Dim index As Integer
        For index = 0 To m_ParameterArea.Length - 1
            If Not m_ParameterArea(index) Is Nothing Then
                m_ParameterArea(index).Connected = m_Connected
            End If
        Next
        Me.UpdateBackColor()

    End Sub

    ''' <summary>
    ''' Does for the continuous-refresh flag what OnConnectedChanged does for the connection state;
    ''' the resulting back color changes only while connected.
    ''' </summary>
    Private Sub OnContinuousRefreshChanged()
        Dim index As Integer
        For index = 0 To m_ParameterArea.Length - 1
            If Not m_ParameterArea(index) Is Nothing Then
                m_ParameterArea(index).ContinuousRefresh = m_ContinuousRefresh
            End If
        Next
        Me.UpdateBackColor()

    End Sub

    ''' <summary>
    ''' Pushes the new default value to every existing area, skipping empty slots.
    ''' </summary>
    Private Sub OnDisconnectedDefaultValueChanged()
        Dim index As Integer
        For index = 0 To m_ParameterArea.Length - 1
            If Not m_ParameterArea(index) Is Nothing Then
                m_ParameterArea(index).DisconnectedDefaultValue = m_DisconnectedDefaultValue
            End If
        Next
        Me.UpdateBackColor()

    End Sub

    ''' <summary>The part of a parameter area.</summary>
    ''' <remarks></remarks>
    Public Enum ParameterPart
        ''' <summary>
        ''' Selects which of the three columns AdjustParameterPartWidth measures and sets.
        ''' </summary>
        Label
        Value
        Unit
    End Enum

    ''' <summary>
    ''' Gives one column the same width in every area: the first pass finds the largest required
    ''' text width over all areas, and the second pass writes it back while keeping each area's
    ''' current height. E.g. widths 35.2, 12.0 and 48.6 give Ceiling(48.6) = 49, and widths that are
    ''' all 0 give the minimum of 20.
    ''' </summary>
    Private Sub AdjustParameterPartWidth(ByVal aParameterPart As ParameterPart)
        Dim neededWidth As Integer
        Dim maxTextWidth As Single
        Dim textSize As Single

        ' With zero areas both loops are empty and nothing changes.
        If (m_ParameterArea Is Nothing) Then Return

        maxTextWidth = 0.0
        textSize = 0.0
        For index As Integer = 0 To m_ParameterArea.Length - 1
            Select Case aParameterPart
                Case ParameterPart.Label
                    textSize = m_ParameterArea(index).LabelRequiredTextSize.Width
                Case ParameterPart.Value
                    textSize = m_ParameterArea(index).ValueRequiredTextSize.Width
                Case ParameterPart.Unit
                    textSize = m_ParameterArea(index).UnitRequiredTextSize.Width
            End Select
            If (maxTextWidth < textSize) Then
                maxTextWidth = textSize
            End If
        Next
        ' Rounds up, so the widest text is never clipped by a fractional pixel.
        neededWidth = CInt(Math.Ceiling(maxTextWidth))
        If (neededWidth < c_MinTextWidth) Then neededWidth = c_MinTextWidth
        If (neededWidth > c_MaxTextWidth) Then neededWidth = c_MaxTextWidth

        For index As Integer = 0 To m_ParameterArea.Length - 1
            Select Case aParameterPart
                Case ParameterPart.Label
                    m_ParameterArea(index).LabelClientSize = New System.Drawing.Size(neededWidth, m_ParameterArea(index).LabelClientSize.Height)
                Case ParameterPart.Value
                    m_ParameterArea(index).ValueClientSize = New System.Drawing.Size(neededWidth, m_ParameterArea(index).ValueClientSize.Height)
                Case ParameterPart.Unit
                    m_ParameterArea(index).UnitClientSize = New System.Drawing.Size(neededWidth, m_ParameterArea(index).UnitClientSize.Height)
            End Select
        Next
    End Sub

    ''' <summary>Adjust width of the parameterAreas.</summary>
    ''' <remarks></remarks>
    Public Sub AdjustParametersArea()

        ' Sizes each column separately, so the label, value and unit widths each come from their
        ' own widest texts.
        AdjustParameterPartWidth(ParameterPart.Label)
        AdjustParameterPartWidth(ParameterPart.Value)
        AdjustParameterPartWidth(ParameterPart.Unit)

        If (m_ParameterArea.Length > 0) Then
            ' The width is taken from the first area alone, because its part widths now equal
            ' those of every other area; e.g. a RequiredWidth of 150 with a space of 2 gives 154.
            Me.Width = CInt(m_ParameterArea(0).RequiredWidth + 2 * m_ParameterAreaSpace)
        End If

    End Sub

    'BackColor
    Private Sub UpdateBackColor()
        ' Covers three cases: connected and refreshing uses the continuous-refresh color,
        ' connected alone uses the connected color, and disconnected always uses the disconnected
        ' color.
        If m_Connected Then
            If m_ContinuousRefresh Then
                Me.BackColor = m_BackColorContinuousRefresh
            Else
                Me.BackColor = m_BackColorConnected
            End If
        Else
            Me.BackColor = m_BackColorDisconnected
        End If

    End Sub

#End Region

#Region "Layout"

    ''' <summary>
    ''' Places one area in the vertical stack by its index. With a space of 2 and a height of 17,
    ''' each row steps by 17 + 2·2 = 21, so index 0 goes to (2, 2) and index 1 to (2, 23). Each area
    ''' is 19 high and as wide as the client area less 4, which leaves a 2 pixel gap between rows.
    ''' </summary>
    Private Sub SetParameterBounds(ByVal parameterArea As CParameterArea, ByVal index As Integer)
        If (Not parameterArea Is Nothing) Then
            parameterArea.DockPadding.Top = 2
            parameterArea.SetBounds(m_ParameterAreaSpace, index * (Me.m_ParameterAreaHeight + 2 * Me.m_ParameterAreaSpace) + Me.m_ParameterAreaSpace, _
            Me.ClientSize.Width - 2 * m_ParameterAreaSpace, m_ParameterAreaHeight + m_ParameterAreaSpace)
        End If
    End Sub

#End Region

#Region "Localization"
    ''' <summary>
    ''' Forwards the locale identifier to every existing area, skipping empty slots.
    ''' </summary>
    Public Sub SetLanguage(ByVal aLCID As Integer)
        For index As Integer = 0 To m_ParameterArea.Length - 1
            If (Not m_ParameterArea(index) Is Nothing) Then
                m_ParameterArea(index).SetLanguage(aLCID)
            End If

        Next
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Reading returns the array length. Setting runs InitializeDynamicComponents only when the
    ''' count changes, so assigning the current value leaves the existing areas untouched.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <DefaultValue(1)> _
    Public Property ParameterAreaCount() As Integer
        Get
            Return m_ParameterArea.Length
        End Get
        Set(ByVal Value As Integer)
            If m_ParameterArea.Length <> Value Then
                Me.InitializeDynamicComponents(Value)
            End If
        End Set
    End Property


    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ParameterAreaBackColor() As Color
        Get
            Return m_ParameterAreaBackColor
        End Get
        Set(ByVal Value As Color)
            ' The equality check skips the loop when the color is unchanged; otherwise every
            ' existing area gets the new back color.
            If Not m_ParameterAreaBackColor.Equals(Value) Then
                m_ParameterAreaBackColor = Value

                'Sync Areas
                For index As Integer = 0 To m_ParameterArea.Length - 1
                    If Not m_ParameterArea(index) Is Nothing Then
                        m_ParameterArea(index).BackColor = m_ParameterAreaBackColor
                    End If
                Next

            End If
        End Set
    End Property


    ''' <summary>
    ''' Passed to each area as ForeColorConnected; it is stored first so that areas created later
    ''' receive it too.
    ''' </summary>
    Public Property ParameterAreaForeColorConnected() As Color
        Get
            Return m_ParameterAreaForeColorConnected
        End Get
        Set(ByVal Value As Color)
            If Not m_ParameterAreaForeColorConnected.Equals(Value) Then
                m_ParameterAreaForeColorConnected = Value

                'Sync Areas
                For index As Integer = 0 To m_ParameterArea.Length - 1
                    If Not m_ParameterArea(index) Is Nothing Then
                        m_ParameterArea(index).ForeColorConnected = m_ParameterAreaForeColorConnected
                    End If
                Next
            End If

        End Set
    End Property


    Public Property ParameterAreaForeColorDisconnected() As Color
        Get
            Return m_ParameterAreaForeColorDisconnected
        End Get
        Set(ByVal Value As Color)
            If Not m_ParameterAreaForeColorDisconnected.Equals(Value) Then
                m_ParameterAreaForeColorDisconnected = Value

                'Sync Areas
                For index As Integer = 0 To m_ParameterArea.Length - 1
                    If Not m_ParameterArea(index) Is Nothing Then
                        m_ParameterArea(index).ForeColorDisconnected = m_ParameterAreaForeColorDisconnected
                    End If
                Next
            End If
        End Set
    End Property

    Public Property ParameterAreaForeColorContinuousRefresh() As Color
        Get
            Return m_ParameterAreaForeColorContinuousRefresh
        End Get
        Set(ByVal Value As Color)
            If Not m_ParameterAreaForeColorContinuousRefresh.Equals(Value) Then
                m_ParameterAreaForeColorContinuousRefresh = Value

                'Sync Areas
                For index As Integer = 0 To m_ParameterArea.Length - 1
                    If Not m_ParameterArea(index) Is Nothing Then
                        m_ParameterArea(index).ForeColorContinuousRefresh = m_ParameterAreaForeColorContinuousRefresh
                    End If
                Next
            End If
        End Set
    End Property


    Public Property ParameterAreaForeColorUpdate() As Color
        Get
            Return m_ParameterAreaForeColorUpdate
        End Get
        Set(ByVal Value As Color)
            If Not m_ParameterAreaForeColorUpdate.Equals(Value) Then
                m_ParameterAreaForeColorUpdate = Value

                'Sync Areas
                For index As Integer = 0 To m_ParameterArea.Length - 1
                    If Not m_ParameterArea(index) Is Nothing Then
                        m_ParameterArea(index).ForeColorUpdate = m_ParameterAreaForeColorUpdate
                    End If
                Next
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ParameterAreaSpace() As Integer
        Get
            Return m_ParameterAreaSpace
        End Get
        Set(ByVal Value As Integer)
            ' Has no equality check, so every assignment re-places all areas with the new margin.
            ' The control width is recomputed only by the next AdjustParametersArea call or
            ' text-change event.
            m_ParameterAreaSpace = Value

            For index As Integer = 0 To m_ParameterArea.Length - 1
                If Not m_ParameterArea(index) Is Nothing Then
                    SetParameterBounds(m_ParameterArea(index), index)
                End If
            Next
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ParameterAreaHeight() As Integer
        Get
            Return m_ParameterAreaHeight
        End Get
        Set(ByVal Value As Integer)
            ' Every assignment re-places all areas; the new height changes both each area's height
            ' and the row pitch.
            m_ParameterAreaHeight = Value

            For index As Integer = 0 To m_ParameterArea.Length - 1
                If Not m_ParameterArea(index) Is Nothing Then
                    SetParameterBounds(m_ParameterArea(index), index)
                End If
            Next
        End Set
    End Property

    'Value from date
    Public Property PromptValueFromDate() As String
        Get
            Return m_PromptValueFromDate
        End Get
        Set(ByVal Value As String)
            ' Stored first so that areas created later get it, then copied to every existing area.
            m_PromptValueFromDate = Value

            'Sync Areas
            For index As Integer = 0 To m_ParameterArea.Length - 1
                If Not m_ParameterArea(index) Is Nothing Then
                    m_ParameterArea(index).PromptValueFromDate = m_PromptValueFromDate
                End If
            Next

        End Set
    End Property

    Public Property DisplayToolTip() As Boolean
        Get
            Return m_DisplayToolTip
        End Get
        Set(ByVal Value As Boolean)
            ' Stored for new areas and copied to every existing one; there is no equality check,
            ' so every assignment reaches all areas.
            m_DisplayToolTip = Value

            'Sync Areas
            For index As Integer = 0 To m_ParameterArea.Length - 1
                If Not m_ParameterArea(index) Is Nothing Then
                    m_ParameterArea(index).DisplayToolTip = m_DisplayToolTip
                End If
            Next

        End Set
    End Property

    Public Property Connected() As Boolean
        Get
            Return m_Connected
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change reaches OnConnectedChanged, which updates all areas and the back
            ' color.
            If m_Connected <> Value Then
                m_Connected = Value
                OnConnectedChanged()
            End If
        End Set
    End Property

    Public Property ContinuousRefresh() As Boolean
        Get
            Return m_ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change reaches OnContinuousRefreshChanged.
            If m_ContinuousRefresh <> Value Then
                m_ContinuousRefresh = Value
                OnContinuousRefreshChanged()
            End If
        End Set
    End Property

    'Background color 
    Public Property BackColorConnected() As System.Drawing.Color
        Get
            Return m_BackColorConnected
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' Recomputes the back color at once, though this color is shown only while connected
            ' and not continuously refreshing.
            If Not m_BackColorConnected.Equals(Value) Then
                m_BackColorConnected = Value
                UpdateBackColor()
            End If
        End Set
    End Property

    Public Property BackColorContinuousRefresh() As System.Drawing.Color
        Get
            Return m_BackColorContinuousRefresh
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If Not m_BackColorContinuousRefresh.Equals(Value) Then
                m_BackColorContinuousRefresh = Value
                UpdateBackColor()
            End If
        End Set
    End Property

    Public Property BackColorDisconnected() As System.Drawing.Color
        Get
            Return m_BackColorDisconnected
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If Not m_BackColorDisconnected.Equals(Value) Then
                m_BackColorDisconnected = Value
                UpdateBackColor()
            End If
        End Set
    End Property

    'Default value
    Public Property DisconnectedDefaultValue() As String
        Get
            Return m_DisconnectedDefaultValue
        End Get
        Set(ByVal Value As String)
            ' Uses the VB string comparison, under which Nothing and an empty string compare
            ' equal, so switching between the two does not propagate to the areas.
            If m_DisconnectedDefaultValue <> Value Then
                m_DisconnectedDefaultValue = Value
                OnDisconnectedDefaultValueChanged()
            End If
        End Set
    End Property

    'Indexed properties of parameter areas
    Default Public ReadOnly Property ParameterArea(ByVal Index As Integer) As CParameterArea
        Get
            ' Default property, so callers can write areas(0); an index outside 0 to
            ' ParameterAreaCount - 1 throws IndexOutOfRangeException from the array access.
            Return m_ParameterArea(Index)
        End Get
    End Property

#End Region

#Region "Event Handler"

    ''' <summary>
    ''' Subscribes to the text-change events of any CParameterArea added to Controls, including
    ''' those created by InitializeDynamicComponents; other child controls are ignored.
    ''' </summary>
    Private Sub CParametersArea_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        Dim aControl As Control

        aControl = e.Control
        If TypeOf aControl Is CParameterArea Then
            With DirectCast(aControl, CParameterArea)
                AddHandler .LabelChanged, New CParameterArea.LabelChangedEventHandler(AddressOf ParameterArea_LabelChanged)
                AddHandler .ValueChanged, New CParameterArea.ValueChangedEventHandler(AddressOf ParameterArea_ValueChanged)
                AddHandler .UnitChanged, New CParameterArea.UnitChangedEventHandler(AddressOf ParameterArea_UnitChanged)
            End With
        End If

    End Sub

    Private Sub CParametersArea_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlRemoved
        Dim aControl As Control

        aControl = e.Control
        If TypeOf aControl Is CParameterArea Then
            With DirectCast(aControl, CParameterArea)
                ' RemoveHandler with a new delegate still matches the subscription, because
                ' delegates compare equal when their target and method are the same.
                RemoveHandler .LabelChanged, New CParameterArea.LabelChangedEventHandler(AddressOf ParameterArea_LabelChanged)
                RemoveHandler .ValueChanged, New CParameterArea.ValueChangedEventHandler(AddressOf ParameterArea_ValueChanged)
                RemoveHandler .UnitChanged, New CParameterArea.UnitChangedEventHandler(AddressOf ParameterArea_UnitChanged)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Resizes only the label column across all areas, then recomputes this control's width from
    ''' the first area, as AdjustParametersArea does.
    ''' </summary>
    Private Sub ParameterArea_LabelChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        AdjustParameterPartWidth(ParameterPart.Label)
        If (m_ParameterArea.Length > 0) Then
            Me.Width = CInt(m_ParameterArea(0).RequiredWidth + 2 * m_ParameterAreaSpace)
        End If
    End Sub

    ''' <summary>
    ''' Resizes only the value column across all areas, then recomputes this control's width from
    ''' the first area.
    ''' </summary>
    Private Sub ParameterArea_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        AdjustParameterPartWidth(ParameterPart.Value)
        If (m_ParameterArea.Length > 0) Then
            Me.Width = CInt(m_ParameterArea(0).RequiredWidth + 2 * m_ParameterAreaSpace)
        End If
    End Sub

    ''' <summary>
    ''' Resizes only the unit column across all areas, then recomputes this control's width from the
    ''' first area.
    ''' </summary>
    Private Sub ParameterArea_UnitChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        AdjustParameterPartWidth(ParameterPart.Unit)
        If (m_ParameterArea.Length > 0) Then
            Me.Width = CInt(m_ParameterArea(0).RequiredWidth + 2 * m_ParameterAreaSpace)
        End If
    End Sub

    ''' <summary>
    ''' Re-applies the bounds of every area on each layout pass, so their widths follow changes to
    ''' this control's client width.
    ''' </summary>
    Private Sub CParametersArea_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        Dim spaceY As Integer
        spaceY = 4
        For index As Integer = 0 To m_ParameterArea.Length - 1
            If Not m_ParameterArea(index) Is Nothing Then
                SetParameterBounds(m_ParameterArea(index), index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the column widths and this control's width once more when the control is loaded.
    ''' </summary>
    Private Sub CParametersArea_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_IsLoaded = True
        AdjustParametersArea()

    End Sub

#End Region
End Class
