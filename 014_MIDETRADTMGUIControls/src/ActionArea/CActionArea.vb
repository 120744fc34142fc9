' Provides the OK/Apply/Cancel/Close button strip of a mediator-based GUI, together with the event
' data it sends and receives. CActionArea is a colleague: other colleagues reach it only through
' UpdateGUI, and it reports back only through ChangedGUI. It caches the user level, lock flag,
' online mode, navigation root and selected node from separate events. Each refresh through
' UpdateActionButtons reads whatever was cached last, so the root node and user level should
' arrive before a node selection or an ActionAreaUpdate. Button clicks leave as
' CActionAreaEventData carrying which button was pressed. Captions, tooltips, colours and the
' ignore-disabling flag come from the data server's dictionary and configuration table.
Option Strict On
Option Explicit On

Imports System.Drawing

Imports MIDETRA.DTM.Global.Tracing
Imports System.Reflection
Imports System.Windows.Forms

Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface

Imports NTR = MIDETRA.DTM.GUI.Interface.Remoting

Imports MIDETRA.DTM.GUI.Controls.NavigationArea
Imports MIDETRA.DTM.GUI.Controls.StatusBar

Namespace ActionArea

    ''' <summary>
    ''' Event payload with two shapes: a click event carries only Button, while an update event
    ''' carries only the data server and online flag. The fields a constructor does not set keep
    ''' their defaults (Nothing or False).
    ''' </summary>
    Public Class CActionAreaEventData : Inherits CCommonGUIEventData

        Public Sub New(ByVal aEventId As Int32, ByVal aButton As ActionAreaButton)
            MyBase.New(aEventId)
            m_Button = aButton
        End Sub

        ''' <summary>
        ''' Used for ActionAreaUpdate; UpdateGUI reads GUIDataServer, OnlineMode and the inherited
        ''' ConfigurationEntries from it.
        ''' </summary>
        Public Sub New(ByVal aEventId As Int32, ByVal aGUIDataServer As NTR.IGUIDataServer, ByVal abOnlineMode As Boolean)
            MyBase.New(aEventId)
            m_GUIDataServer = aGUIDataServer
            m_bOnlineMode = abOnlineMode
        End Sub

        Public Property Button() As ActionAreaButton
            Get
                Return m_Button
            End Get
            Set(ByVal Value As ActionAreaButton)
                m_Button = Value
            End Set
        End Property

        Public ReadOnly Property GUIDataServer() As NTR.IGUIDataServer
            Get
                Return m_GUIDataServer
            End Get
        End Property

        Public ReadOnly Property OnlineMode() As Boolean
            Get
                Return m_bOnlineMode
            End Get
        End Property

#Region "Private"

        Private m_Button As ActionAreaButton
        Private m_GUIDataServer As NTR.IGUIDataServer
        Private m_bOnlineMode As Boolean

#End Region

    End Class

    Partial Public Class CActionArea : Inherits CGUIColleague

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            PostInitializeComponent()
        End Sub

#Region "Private"

        Private Sub PostInitializeComponent()

        End Sub

        ''' <summary>
        ''' Fills the four captions and four tooltips in one dictionary request. A Nothing server
        ''' leaves the existing texts untouched.
        ''' </summary>
        Private Sub GetDictionaryText(ByVal aGUIDataServer As NTR.IGUIDataServer)

            If aGUIDataServer Is Nothing Then Return

            Dim s() As String = New String() {"GuiAcBtnOKTxt", _
                                              "GuiAcBtnApplyTxt", _
                                              "GuiAcBtnCancelTxt", _
                                              "GuiAcBtnCloseTxt", _
                                              "GuiAcBtnOKToolTipTxt", _
                                              "GuiAcBtnApplyToolTipTxt", _
                                              "GuiAcBtnCancelToolTipTxt", _
                                              "GuiAcBtnCloseToolTipTxt"}

            ' The results are read positionally: the text for a key is taken at that key's index
            ' in s. The returned array is therefore expected to have one entry per requested key,
            ' in the same order.
            Dim texts() As String = aGUIDataServer.GetDictionaryTexts("STRING", s)
            ' If no texts come back, a message is reported to the mediator and every caption and
            ' tooltip keeps its previous value.
            If texts Is Nothing Then
                ChangedGUI(New CGUIControlEventData("No language text defined", _
                                                    System.Reflection.MethodBase.GetCurrentMethod()), Me)
                Exit Sub
            End If

            cmdOk.Text = texts(Array.IndexOf(s, "GuiAcBtnOKTxt"))
            cmdApply.Text = texts(Array.IndexOf(s, "GuiAcBtnApplyTxt"))
            cmdCancel.Text = texts(Array.IndexOf(s, "GuiAcBtnCancelTxt"))
            cmdClose.Text = texts(Array.IndexOf(s, "GuiAcBtnCloseTxt"))

            ToolTip1.SetToolTip(cmdOk, texts(Array.IndexOf(s, "GuiAcBtnOKToolTipTxt")))
            ToolTip1.SetToolTip(cmdApply, texts(Array.IndexOf(s, "GuiAcBtnApplyToolTipTxt")))
            ToolTip1.SetToolTip(cmdCancel, texts(Array.IndexOf(s, "GuiAcBtnCancelToolTipTxt")))
            ToolTip1.SetToolTip(cmdClose, texts(Array.IndexOf(s, "GuiAcBtnCloseToolTipTxt")))

        End Sub

        ''' <summary>
        ''' Derives visibility, enabled state and default-button marking from the selected node, the
        ''' root node, the cached user level and the lock flag. With no node the defaults are: not
        ''' direct mode, editable and locked. Offline, that shows OK/Apply/Cancel with OK and Apply
        ''' disabled, and Cancel marked as default.
        ''' </summary>
        Private Sub UpdateActionButtons(ByVal aNode As NTR.IGUINavigationNode, ByVal aRootNode As NTR.IGUINavigationNode, _
                                        ByVal abOnlineMode As Boolean)

            'Set visibility.
            Dim bDirectMode As Boolean = False
            Dim bHasEditableParameters As Boolean = True
            Dim bIsLocked As Boolean = True
            If Not aNode Is Nothing Then
                bDirectMode = aNode.IsDirectMode
                ' A node that is locked for this user level, or a ControlsLock event still in
                ' force, disables OK and Apply but never Cancel or Close.
                bIsLocked = (aNode.IsLocked(m_UserLevel) Or m_Locked)
                If Not aRootNode Is Nothing Then
                    ' Editability is judged on the whole tree from the root using the offline
                    ' child option. If the root is unknown, the buttons are assumed to be
                    ' editable.
                    bHasEditableParameters = aRootNode.HasEditableParameters(m_UserLevel, NodeChildOption.Offline)
                End If
            End If

            ' The three data-set buttons appear only when offline, not in direct mode and with
            ' something editable. Otherwise only Close is shown, so exactly one of the two groups
            ' is visible.
            Dim bShowDataSetButtons As Boolean = (Not bDirectMode And bHasEditableParameters And Not abOnlineMode)

            cmdOk.Visible = bShowDataSetButtons
            cmdApply.Visible = bShowDataSetButtons
            cmdCancel.Visible = bShowDataSetButtons

            cmdClose.Visible = Not bShowDataSetButtons

            'Set enable state.
            cmdOk.Enabled = Not bIsLocked
            cmdApply.Enabled = Not bIsLocked
            cmdCancel.Enabled = True
            cmdClose.Enabled = True

            'Set DefaultButton
            If cmdOk.Visible And cmdOk.Enabled Then
                cmdOk.NotifyDefault(True)
                cmdCancel.NotifyDefault(False)
                cmdClose.NotifyDefault(False)
            Else
                cmdOk.NotifyDefault(False)
                cmdCancel.NotifyDefault(cmdCancel.Visible)
                cmdClose.NotifyDefault(cmdClose.Visible)
            End If

        End Sub

        Private Sub UpdateActionButtonsBackcolor(ByVal aColor As Color)

            cmdOk.BackColor = aColor
            cmdApply.BackColor = aColor
            cmdCancel.BackColor = aColor
            cmdClose.BackColor = aColor

        End Sub

        Private Sub UpdateActionButtonsForecolor(ByVal aColor As Color)

            cmdOk.ForeColor = aColor
            cmdApply.ForeColor = aColor
            cmdCancel.ForeColor = aColor
            cmdClose.ForeColor = aColor

        End Sub

        ''' <summary>
        ''' Applies each configuration entry. An entry is accepted only if its key is known and its
        ''' value parses; anything else is reported per entry and processing continues with the next
        ''' key.
        ''' </summary>
        Private Sub SetConfiguration(ByVal aConfEntries As Collections.Hashtable, ByVal applPath As String)

            For Each sKey As String In aConfEntries.Keys

                Dim bKnown As Boolean = False
                Dim bUnKnownKey As Boolean = False

                Select Case sKey

                    Case "BACKCOLOR"

                        Dim col As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(sKey).ToString)
                        ' An unparsable colour comes back as an empty Color, leaves the current
                        ' colour unchanged and counts as an unsupported value.
                        If Not col.IsEmpty Then
                            Me.BackColor = col
                            bKnown = True
                        End If

                    Case "BUTTON_BACKCOLOR"

                        Dim col As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(sKey).ToString)
                        If Not col.IsEmpty Then
                            UpdateActionButtonsBackcolor(col)
                            bKnown = True
                        End If

                    Case "BUTTON_FORECOLOR"

                        Dim col As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(sKey).ToString)
                        If Not col.IsEmpty Then
                            UpdateActionButtonsForecolor(col)
                            bKnown = True
                        End If

                    Case "IGNORE_DISABLING"

                        Dim sVal As String = aConfEntries.Item(sKey).ToString.Trim
                        ' Only the words true or false are accepted, case-insensitive after
                        ' trimming. For example, " TRUE " becomes True, while "1" or "yes" is
                        ' rejected and reported.
                        If String.Compare(sVal, Boolean.FalseString, True) = 0 _
                            Or String.Compare(sVal, Boolean.TrueString, True) = 0 Then
                            m_IgnoreDisabling = CBool(sVal)
                            bKnown = True
                        End If

                    Case Else
                        bUnKnownKey = True

                End Select

                ' An unknown key is reported as a warning. A known key with a bad value is
                ' reported as an error. Both messages name the configuration table.
                If Not bKnown Then
                    Dim sTableName As String = _
                        [Enum].GetName(GetType(TableNames), TableNames.GuiFDTMConfiguration)
                    If bUnKnownKey Then
                        ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.No_VALUE_DEFINED_FOR_KEY__0__DEFINED_IN_TABLE__1__), _
                                    sTableName, sKey), MethodBase.GetCurrentMethod, ITracer.RTSeverity.Warning), Me)

                    Else
                        ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.DEFINED_VALUE_FOR_KEY__0__IS_NOT_SUPPORTED__1__), _
                                    sTableName, sKey), MethodBase.GetCurrentMethod, ITracer.RTSeverity.Error), Me)
                    End If
                End If

            Next

        End Sub

        ''' <summary>
        ''' Shows the wait cursor while the mediator handles the click. The Finally block restores
        ''' the previous cursor even if a receiver throws.
        ''' </summary>
        Private Sub ChangedGUIButtonClicked(ByVal aButtonID As ActionAreaButton)

            Dim prevCursor As Cursor = Me.Cursor
            Try
                Me.Cursor = Cursors.WaitCursor
                Dim oEventData As New CActionAreaEventData(ChangeEvents.ActionAreaButtonClicked, aButtonID)
                ChangedGUI(oEventData, Me)
            Finally
                Me.Cursor = prevCursor
            End Try

        End Sub

#End Region

#Region "Protected"

        ''' <summary>
        ''' Dispatches mediator events and ignores unlisted IDs. The result is always Ok.
        ''' SetUserLevel and NavigationSetTreeViewStructure only store state, and the buttons pick
        ''' it up at the next refresh.
        ''' </summary>
        Public Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult

            Dim result As CGUIEventData.eResult = CGUIEventData.eResult.Ok

            Select Case aEventData.EventID

                Case ChangeEvents.SetUserLevel

                    Dim e As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                    m_UserLevel = e.UserLevel

                Case ChangeEvents.ControlsLock

                    m_Locked = True
                    UpdateActionButtons(m_SelectedNode, m_NavigationRootNode, m_bOnlineMode)

                Case ChangeEvents.ControlsUnLock

                    m_Locked = False
                    UpdateActionButtons(m_SelectedNode, m_NavigationRootNode, m_bOnlineMode)

                Case ChangeEvents.ControlsDisable

                    ' The result equals m_IgnoreDisabling, so a disable event leaves the control
                    ' enabled when that flag is set.
                    Me.Enabled = (False Or m_IgnoreDisabling)

                Case ChangeEvents.ControlsEnable

                    ' Or with True always gives True, so enabling happens whatever the flag holds.
                    Me.Enabled = (True Or m_IgnoreDisabling)

                Case ChangeEvents.NavigationSetTreeViewStructure

                    Dim e As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)
                    m_NavigationRootNode = e.NavigationNode

                Case ChangeEvents.NavigationSelectedNodeInfo

                    Dim e As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)
                    If Not e Is Nothing Then
                        Dim node As NTR.IGUINavigationNode = e.NavigationNode
                        m_SelectedNode = e.NavigationNode
                        UpdateActionButtons(m_SelectedNode, m_NavigationRootNode, m_bOnlineMode)
                    End If

                Case ChangeEvents.SetLanguage

                    Dim e As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                    GetDictionaryText(e.GUIDataServer)

                Case ChangeEvents.ActionAreaUpdate

                    Dim e As CActionAreaEventData = CType(aEventData, CActionAreaEventData)
                    ' Texts are reloaded and the online mode is stored before the refresh, so the
                    ' button set reflects the new mode. Configuration is applied last.
                    GetDictionaryText(e.GUIDataServer)
                    m_bOnlineMode = e.OnlineMode
                    UpdateActionButtons(m_SelectedNode, m_NavigationRootNode, m_bOnlineMode)

                    If Not e.ConfigurationEntries Is Nothing Then
                        If e.ConfigurationEntries.Count > 0 Then
                            ' The data server's mirror is dereferenced here, so it must be present
                            ' whenever configuration entries are sent.
                            Dim mirror As NTR.IGUIMirror = e.GUIDataServer.Mirror
                            Me.SetConfiguration(e.ConfigurationEntries, mirror.Environment.ApplicationPath)
                        End If
                    End If

            End Select

            Return result

        End Function

        Private Sub CActionArea_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
            ' Centres the buttons vertically, offset by one pixel, using cmdApply's height for all
            ' four. For example, height 40 with buttons 23 high gives 17/2 = 8.5, which Math.Round
            ' rounds to even, giving 8, so Top is 9.
            Dim iTop As Int32 = CInt(Math.Round((Me.Height - cmdApply.Height) / 2)) + 1
            cmdApply.Top = iTop
            cmdCancel.Top = iTop
            cmdOk.Top = iTop
            cmdClose.Top = iTop
        End Sub

        Private Sub CActionArea_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

            ' Reports disposal to the mediator as an Information trace with empty text, identified
            ' by this method.
            ChangedGUI(New CGUIControlEventData("", MethodBase.GetCurrentMethod, _
                                                ITracer.RTSeverity.Information), Me)

        End Sub

#End Region 'Protected

#Region "Buttons Implementation"

        Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
            ChangedGUIButtonClicked(ActionAreaButton.Ok)
        End Sub

        Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdApply.Click
            ChangedGUIButtonClicked(ActionAreaButton.Apply)
        End Sub

        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
            ChangedGUIButtonClicked(ActionAreaButton.Cancel)
        End Sub

        Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
            ChangedGUIButtonClicked(ActionAreaButton.Close)
        End Sub

#End Region

#Region "Private"

        ''' <summary>
        ''' Last node reported by NavigationSelectedNodeInfo; it is re-evaluated on every lock,
        ''' unlock or update event.
        ''' </summary>
        Private m_SelectedNode As NTR.IGUINavigationNode
        Private m_NavigationRootNode As NTR.IGUINavigationNode
        Private m_UserLevel As Integer
        ''' <summary>
        ''' Set by ControlsLock and cleared by ControlsUnLock; it is ORed with the node's own lock.
        ''' </summary>
        Private m_Locked As Boolean
        ''' <summary>
        ''' Set only from the IGNORE_DISABLING configuration entry. It is False until such an entry
        ''' is applied.
        ''' </summary>
        Private m_IgnoreDisabling As Boolean
        Private m_bOnlineMode As Boolean = False

#End Region

    End Class

End Namespace
