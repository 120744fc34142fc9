' Shows one parameter as a caption, value and unit label, plus a picture that marks where the
' value comes from. Any text or font change on these labels re-measures that label's text, caches
' the size for the paint handlers and raises the matching change event. The connection state picks
' the font style, the value text and the colours. Setting a value while connected stamps the time
' for the tooltip and starts a one-shot timer. Until that timer ticks, the labels use the update
' colour.
#Region " Imports "

Imports System.Globalization
Imports MIDETRA.DTM.GUI.Interface

Imports MIDETRA.DTM.PrivateFunctions

#End Region

#Region " Class CParameterArea "

Partial Public Class CParameterArea

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.lblState.ImageList = m_GuiImages.ImageGUIControls
        Me.lblState.ImageIndex = 0
        Me.lblState.Text = String.Empty
        Me.lblState.Visible = False
        ' Setting the text fires lblValue_TextChanged, so the value size is measured and
        ' ValueChanged is raised during construction.
        Me.lblValue.Text = Me.DisconnectedDefaultValue
        Me.pictState.Image = Me.lblState.ImageList.Images(Me.lblState.ImageIndex)

    End Sub

#End Region

#Region " Constants "

    ''' <summary>
    ''' Extra pixels added to each measured width. For example, a measured width of 57.3 is cached
    ''' as 58.3.
    ''' </summary>
    Private Const c_TextWidthSpace As Integer = 1
    ''' <summary>
    ''' Milliseconds the update colour stays on after a value is set while connected.
    ''' </summary>
    Private Const c_UpdateRefreshTime As Integer = 1500

#End Region

#Region " Variables "

    ''' <summary>
    ''' Cached text sizes, refreshed on every text or font change of the matching label and handed
    ''' to the paint handlers for trimming.
    ''' </summary>
    Private m_LabelRequiredTextSize As SizeF
    Private m_ValueRequiredTextSize As SizeF
    Private m_UnitRequiredTextSize As SizeF
    ''' <summary>
    ''' Changed only through the Connected setter, so that OnConnectedChanged always runs on a real
    ''' change.
    ''' </summary>
    Private m_Connected As Boolean
    Private m_ContinuousRefresh As Boolean
    Private m_DisconnectedDefaultValue As String = String.Empty
    Private m_ForeColorConnected As Color = SystemColors.ControlText
    Private m_ForeColorDisconnected As Color = SystemColors.ControlText
    Private m_ForeColorContinuousRefresh As Color = SystemColors.ControlText
    Private m_ForeColorUpdate As Color = SystemColors.ControlText

    Private m_Language As Integer

    ''' <summary>
    ''' An empty name gives the invariant culture, which formats the tooltip time until SetLanguage
    ''' replaces it.
    ''' </summary>
    Private m_CultureInfo As New CultureInfo(String.Empty)

    Private m_PromptValueFromDate As String = "As of "
    ''' <summary>
    ''' The default Date value marks that no value has been stamped yet; UpdateToolTip compares
    ''' against it to hide the tooltip.
    ''' </summary>
    Private m_ValueFromDate As Date = CDate(Nothing)
    Private m_DisplayToolTip As Boolean = True

    ''' <summary>
    ''' Declared WithEvents so m_RefreshTimer_Tick is wired; a Forms timer ticks on the UI thread,
    ''' so the handlers touch the labels directly.
    ''' </summary>
    Private WithEvents m_RefreshTimer As New System.Windows.Forms.Timer()

    Private m_GuiImages As New CComponents()

    ' True once the label fonts are the ones created in OnConnectedChanged
    Private m_OwnLabelFonts As Boolean

    ' The Datasource where the parameter value comes from
    Private m_ParameterSource As TDataSource = TDataSource.dsParameterWithFilter

#End Region

#Region " Events "

    Public Event UnitChanged(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event ValueChanged(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event LabelChanged(ByVal Sender As Object, ByVal e As EventArgs)

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Measures on a temporary Graphics of this control and disposes it afterwards. If no Graphics
    ''' is obtained, Nothing becomes an empty SizeF.
    ''' </summary>
    Private Function GetRequiredTextSize(ByVal aLabel As Label) As SizeF

        Dim Gra As Graphics = Me.CreateGraphics()
        If Gra Is Nothing Then Return Nothing

        Dim Result As New SizeF(0, 0)

        ' Get the originally text width
        Result = CGUITrimming.ReqiuredMeasuredSize(Gra, aLabel)
        Gra.Dispose()

        ' Work out the minimum width required for this control
        Dim NewTextSize As New SizeF(Result.Width() + c_TextWidthSpace, Result.Height)

        ' Return this
        Return NewTextSize

    End Function

    ''' <summary>
    ''' The colour is chosen in priority order. Disconnected always wins, then a running timer
    ''' (update), then ContinuousRefresh, then the plain connected colour. Example: connected with
    ''' ContinuousRefresh on and a value set 0.5 s ago gives ForeColorUpdate; after the tick it
    ''' gives ForeColorContinuousRefresh.
    ''' </summary>
    Private Sub UpdateControlsForeColor(ByVal aRefreshTimerEnabled As Boolean)

        Dim ForeColor As Color = Me.ForeColorDisconnected

        If m_Connected Then
            If aRefreshTimerEnabled Then
                ForeColor = Me.ForeColorUpdate
            ElseIf m_ContinuousRefresh Then
                ForeColor = Me.ForeColorContinuousRefresh
            Else
                ForeColor = Me.ForeColorConnected
            End If
        End If

        Me.lblLabel.ForeColor = ForeColor
        Me.lblValue.ForeColor = ForeColor
        Me.lblUnit.ForeColor = ForeColor
        Me.ForeColor = ForeColor

    End Sub

    Private Sub OnDisconnectedDefaultValueChanged()

        ' While connected, the displayed value is left alone; the new default applies at the next
        ' disconnect.
        If Not m_Connected Then
            ' If the IParameter is not connected to a tree node use the DisconnectedDefaultValue string
            Me.lblValue.Text = Me.DisconnectedDefaultValue
        End If

    End Sub

    Private Sub UpdateToolTip()

        Dim sAsOf As String = m_PromptValueFromDate & " "

        ' The tooltip is cleared when disconnected, when no value has been stamped since the last
        ' disconnect, or when tooltips are switched off. Otherwise it shows the prompt, a space
        ' and the stamp formatted with m_CultureInfo.
        If (Not m_Connected) Or (m_ValueFromDate = CDate(Nothing)) Or (Not m_DisplayToolTip) Then
            Me.ToolTip1.SetToolTip(Me.lblValue, Nothing)
        Else
            Me.ToolTip1.SetToolTip(Me.lblValue, Me.PromptValueFromDate & " " & m_ValueFromDate.ToString(m_CultureInfo))
        End If

    End Sub

    ''' <summary>
    ''' The overridable hooks only refresh the cached sizes. An override that skips the base call
    ''' leaves the paint handlers with stale sizes.
    ''' </summary>
    Protected Overridable Sub OnLabelChanged()

        m_LabelRequiredTextSize = Me.GetRequiredTextSize(Me.lblLabel)

    End Sub

    Protected Overridable Sub OnValueChanged()

        m_ValueRequiredTextSize = Me.GetRequiredTextSize(Me.lblValue)

    End Sub

    Protected Overridable Sub OnUnitChanged()

        m_UnitRequiredTextSize = Me.GetRequiredTextSize(Me.lblUnit)

    End Sub

    Protected Overridable Sub OnContinuousRefreshChanged()

        Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)

    End Sub

    ''' <summary>
    ''' This runs on every Value assignment, even when the text is unchanged, so re-sending the same
    ''' value still restarts the highlight. Stopping first makes each set get a full fresh interval.
    ''' When disconnected, no stamp or highlight is made.
    ''' </summary>
    Protected Overridable Sub OnValueSet()

        If m_Connected Then

            If m_RefreshTimer.Enabled Then m_RefreshTimer.Stop()
            m_ValueFromDate = Date.Now
            Me.UpdateToolTip()
            m_RefreshTimer.Interval = c_UpdateRefreshTime

            ' Set the refresh time (after this time the value in the text box is display without the backcolor indication)
            m_RefreshTimer.Start()
            Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)

        End If

    End Sub

    ''' <summary>
    ''' A connect makes all three labels bold. A disconnect makes them regular, restores the default
    ''' value, clears the unit and drops the stamp, so the tooltip disappears. A timer still running
    ''' is not stopped, but UpdateControlsForeColor ignores it while disconnected.
    ''' </summary>
    Protected Overridable Sub OnConnectedChanged()

        Dim newFontStyle As FontStyle = FontStyle.Regular

        If m_Connected Then
            newFontStyle = FontStyle.Bold
        Else
            ' If the IParameter is not connected to a tree node use the DisconnectedDefaultValue string
            Me.lblValue.Text = Me.DisconnectedDefaultValue
            Me.lblUnit.Text = String.Empty
            m_ValueFromDate = CDate(Nothing)
        End If

        Dim oldLabelFont As Font = Me.lblLabel.Font
        Dim oldValueFont As Font = Me.lblValue.Font
        Dim oldUnitFont As Font = Me.lblUnit.Font
        ' Each new font fires that label's FontChanged handler, which re-measures the text and
        ' raises the change event.
        Me.lblLabel.Font = New Font(oldLabelFont, newFontStyle)
        Me.lblValue.Font = New Font(oldValueFont, newFontStyle)
        Me.lblUnit.Font = New Font(oldUnitFont, newFontStyle)
        ' The first fonts replaced were not created here, so they are not disposed. The later ones
        ' were created by this method, and disposing them is left to this method alone.
        If m_OwnLabelFonts Then
            oldLabelFont.Dispose()
            oldValueFont.Dispose()
            oldUnitFont.Dispose()
        End If
        m_OwnLabelFonts = True

        Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)
        Me.UpdateToolTip()

    End Sub

#End Region

#Region " Public Properties "

    ' The textual label for this specific parameter
    Public Property Label() As String
        Get
            Return Me.lblLabel.Text
        End Get
        Set(ByVal Value As String)
            ' Only a real change assigns, so the label's TextChanged, and with it LabelChanged,
            ' fires only then.
            If Not Me.lblLabel.Text = Value Then
                Me.lblLabel.Text = Value
            End If
        End Set
    End Property

    Public ReadOnly Property LabelRequiredTextSize() As SizeF
        Get
            Return m_LabelRequiredTextSize
        End Get
    End Property

    Public Property LabelClientSize() As Size
        Get
            Return Me.lblLabel.ClientSize
        End Get
        Set(ByVal Value As Size)
            ' Only resizes the label's client area; the cached required size is unaffected.
            Me.lblLabel.ClientSize = New Size(Value.Width, Value.Height)
        End Set
    End Property

    Public Property Value() As String
        Get
            Return Me.lblValue.Text
        End Get
        Set(ByVal Value As String)
            ' A changed text raises ValueChanged through lblValue_TextChanged before OnValueSet
            ' stamps the time, so listeners see the new text with the old stamp.
            If Not Me.lblValue.Text = Value Then
                Me.lblValue.Text = Value
            End If
            Me.OnValueSet()
        End Set
    End Property

    Public ReadOnly Property ValueRequiredTextSize() As SizeF
        Get
            Return m_ValueRequiredTextSize
        End Get
    End Property

    Public Property ValueClientSize() As Size
        Get
            Return Me.lblValue.ClientSize
        End Get
        Set(ByVal Value As Size)
            Me.lblValue.ClientSize = Value
        End Set
    End Property

    ' The Datasource where the parameter value comes from
    ' Sets also the ParameterSource icon in the listbox
    Public Property ParameterSource() As TDataSource
        Get
            Return m_ParameterSource
        End Get
        Set(ByVal value As TDataSource)
            m_ParameterSource = value
            ' Set the ParameterSource icon in the listbox: the source images of the identification
            ' area, the data set's for a group value, the device's for a device value
            Select Case value
                ' parGroup maps to the Dataset image and parDevice to the Device image. Every
                ' other source, including the field's initial dsParameterWithFilter, maps to None.
                ' The image changes only when this setter runs.
                Case TDataSource.parGroup
                    Me.pictState.Image = m_GuiImages.GetSourceImage(MIDETRA.DTM.GUI.Interface.ParameterSource.Dataset)
                Case TDataSource.parDevice
                    Me.pictState.Image = m_GuiImages.GetSourceImage(MIDETRA.DTM.GUI.Interface.ParameterSource.Device)
                Case Else
                    Me.pictState.Image = m_GuiImages.GetSourceImage(MIDETRA.DTM.GUI.Interface.ParameterSource.None)
            End Select
        End Set
    End Property

    ' The textual label for the unit of this parameter
    Public Property Unit() As String
        Get
            Return Me.lblUnit.Text
        End Get
        Set(ByVal Value As String)
            If Not Me.lblUnit.Text = Value Then
                Me.lblUnit.Text = Value
            End If
        End Set
    End Property

    Public ReadOnly Property UnitRequiredTextSize() As SizeF
        Get
            Return m_UnitRequiredTextSize
        End Get
    End Property

    Public Property UnitClientSize() As Size
        Get
            Return Me.lblUnit.ClientSize
        End Get
        Set(ByVal Value As Size)
            Me.lblUnit.ClientSize = New Size(Value.Width, Value.Height)
        End Set
    End Property

    ' Is the parameter connected to a record in the datasource?
    Public Property Connected() As Boolean
        Get
            Return m_Connected
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the current state again does nothing, so fonts are not rebuilt needlessly.
            If Not m_Connected = Value Then
                m_Connected = Value
                Me.OnConnectedChanged()
            End If
        End Set
    End Property

    ' Should this parameter value be continuously refreshed?
    Public Property ContinuousRefresh() As Boolean
        Get
            Return m_ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            If Not m_ContinuousRefresh = Value Then
                m_ContinuousRefresh = Value
                Me.OnContinuousRefreshChanged()
            End If
        End Set
    End Property

    ' If the IParameter is not connected to a tree node use this string
    Public Property DisconnectedDefaultValue() As String
        Get
            Return m_DisconnectedDefaultValue
        End Get
        Set(ByVal Value As String)

            If Not m_DisconnectedDefaultValue = Value Then
                m_DisconnectedDefaultValue = Value
                Me.OnDisconnectedDefaultValueChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each colour setter recolours at once, using the current timer state, so a change during a
    ''' highlight does not end it.
    ''' </summary>
    Public Property ForeColorConnected() As Color
        Get
            Return m_ForeColorConnected
        End Get
        Set(ByVal Value As Color)
            If Not m_ForeColorConnected.Equals(Value) Then
                m_ForeColorConnected = Value
                Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)
            End If
        End Set
    End Property

    Public Property ForeColorDisconnected() As Color
        Get
            Return m_ForeColorDisconnected
        End Get
        Set(ByVal Value As Color)
            If Not m_ForeColorDisconnected.Equals(Value) Then
                m_ForeColorDisconnected = Value
                Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)
            End If
        End Set
    End Property

    Public Property ForeColorContinuousRefresh() As Color
        Get
            Return m_ForeColorContinuousRefresh
        End Get
        Set(ByVal Value As Color)
            If Not m_ForeColorContinuousRefresh.Equals(Value) Then
                m_ForeColorContinuousRefresh = Value
                Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)
            End If
        End Set
    End Property

    Public Property ForeColorUpdate() As Color
        Get
            Return m_ForeColorUpdate
        End Get
        Set(ByVal Value As Color)
            If Not m_ForeColorUpdate.Equals(Value) Then
                m_ForeColorUpdate = Value
                Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The unit label's left edge plus its client width. For example, Left 180 and width 40 give
    ''' 220.
    ''' </summary>
    Public ReadOnly Property RequiredWidth() As Integer
        Get
            Return CInt(System.Math.Ceiling(lblUnit.Left + lblUnit.ClientSize.Width))
        End Get
    End Property

    Public Property PromptValueFromDate() As String
        Get
            Return Me.m_PromptValueFromDate
        End Get
        Set(ByVal Value As String)
            If Not Me.m_PromptValueFromDate.Equals(Value) Then
                Me.m_PromptValueFromDate = Value
                Me.UpdateToolTip()
            End If
        End Set
    End Property

    Public Property DisplayToolTip() As Boolean
        Get
            Return Me.m_DisplayToolTip
        End Get
        Set(ByVal Value As Boolean)
            If Me.m_DisplayToolTip <> Value Then
                Me.m_DisplayToolTip = Value
                Me.UpdateToolTip()
            End If
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The CultureInfo constructor throws for an LCID it does not know. In that case m_Language is
    ''' already updated, but the culture and the tooltip stay as before.
    ''' </summary>
    Public Sub SetLanguage(ByVal aLCID As Integer)

        m_Language = aLCID
        m_CultureInfo = New CultureInfo(aLCID)
        Me.UpdateToolTip()

    End Sub

#End Region

#Region " Event Handlers "

    Private Sub CParameterArea_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
        ' Also set the back color of the lblvalue. This is because the lblvalue color is also used to indicate if the value is still updating 
        Me.lblValue.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' The paint handlers pass the cached required sizes and ToolTip1 to the trimming helper, with
    ''' an empty string as the last argument.
    ''' </summary>
    Private Sub lblLabel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLabel.Paint

        CGUITrimming.ShowLabelStringTrimming(e, Me.lblLabel, m_LabelRequiredTextSize, Me.ToolTip1, String.Empty)

    End Sub

    Private Sub lblUnit_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblUnit.Paint

        CGUITrimming.ShowLabelStringTrimming(e, Me.lblUnit, m_UnitRequiredTextSize, Me.ToolTip1, String.Empty)

    End Sub

    ''' <summary>
    ''' One-shot timer: after Stop, Enabled is False, so the colour falls back to the
    ''' continuous-refresh or connected colour.
    ''' </summary>
    Private Sub m_RefreshTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RefreshTimer.Tick

        m_RefreshTimer.Stop()
        Me.UpdateControlsForeColor(m_RefreshTimer.Enabled)

    End Sub

    Private Sub CParameterArea_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

    End Sub

    ''' <summary>
    ''' Each font and text handler below refreshes the cached size before raising its event, so
    ''' subscribers read an up-to-date required size.
    ''' </summary>
    Private Sub lblLabel_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLabel.FontChanged

        Me.OnLabelChanged()
        RaiseEvent LabelChanged(Me, New EventArgs)

    End Sub

    Private Sub lblLabel_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLabel.TextChanged

        Me.OnLabelChanged()
        RaiseEvent LabelChanged(Me, New EventArgs)

    End Sub

    Private Sub lblValue_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblValue.FontChanged

        Me.OnValueChanged()
        RaiseEvent ValueChanged(Me, New EventArgs)

    End Sub

    Private Sub lblValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblValue.TextChanged

        Me.OnValueChanged()
        RaiseEvent ValueChanged(Me, New EventArgs)

    End Sub

    Private Sub lblUnit_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblUnit.FontChanged

        Me.OnUnitChanged()
        RaiseEvent UnitChanged(Me, New EventArgs)

    End Sub

    Private Sub lblUnit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblUnit.TextChanged

        Me.OnUnitChanged()

        'Raise the Unit Changed event    
        RaiseEvent UnitChanged(Me, New EventArgs)

    End Sub

#End Region

End Class

#End Region
