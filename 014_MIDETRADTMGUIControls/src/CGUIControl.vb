' Hosts a device GUI as a user control that acts as mediator for its area controls. It walks its
' child controls and sets itself as Mediator on every colleague, sends work to the areas as event
' data through DataExchange, and receives the areas' events in UpdateGUI. InitGUIControl must run
' first after construction: it stores the data server and mirror, applies the configuration
' tables, fills each area and selects the navigation root. Reads, writes, parameter actions and
' cyclic refresh are started here through the mirror and finished through the SetGUIDone… and
' GuiCyclicRefresh callbacks. Nested disable and lock counters and the toolbar buttons' pushed
' state record what is in progress. ExitGUIControl deregisters and disposes the areas only after
' any running communication is cancelled and the prepare-to-release event succeeds.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.Resources
Imports MIDETRA.DTM.Global
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Controls.ApplicationArea
Imports MIDETRA.DTM.GUI.Controls.ActionArea
Imports MIDETRA.DTM.GUI.Controls.MenuBar
Imports MIDETRA.DTM.GUI.Controls.NavigationArea
Imports MIDETRA.DTM.GUI.Controls.IdentificationArea
Imports MIDETRA.DTM.GUI.Controls.ToolBar
Imports MIDETRA.DTM.GUI.Controls.StatusBar

Partial Public Class CGUIControl
    Inherits CGUIMediator
    Implements IGUIControl

    ''' <summary>
    ''' The order matters here: the designer controls must exist before PostInitializeComponent
    ''' walks them to register colleagues, set up the areas and add the overlay.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        '-- register colleagues and initialize all areas
        PostInitializeComponent()
    End Sub

#Region "Initialize Elements"

    ''' <summary>
    ''' The menu bar is hidden outright; when the accessor returns Nothing the step is skipped.
    ''' </summary>
    Private Sub InitializeMenuBar()
        Dim menuBarArea As CMenuBar = Me.MenuBar
        If menuBarArea Is Nothing Then Exit Sub

        '--- Make invisible, because it has no function
        menuBarArea.Visible = False
    End Sub
    ''' <summary>
    ''' Only checks that the toolbar exists and changes nothing, so the toolbar keeps its designer
    ''' settings.
    ''' </summary>
    Private Sub InitializeToolBar()
        Dim toolBarArea As CToolBar = Me.ToolBar
        If toolBarArea Is Nothing Then Exit Sub
    End Sub
    ''' <summary>
    ''' Does nothing; the splitter width is set from the SPLITTER_WIDTH entry in SetConfiguration
    ''' instead.
    ''' </summary>
    Private Sub InitializeSplitter()
    End Sub
    ''' <summary>
    ''' Fills the three identification lines with fixed label, text and tooltip strings; later,
    ''' SetIdentificationData sends the identification configuration table to the area as event
    ''' data.
    ''' </summary>
    Private Sub InitializeIdentArea()
        'empty ident area
        Dim ident As CIdentArea = Me.IdentificationArea
        If ident Is Nothing Then Exit Sub

        'set label
        ident.DeviceInformation.Line1.Label = "Device:"
        'set text
        ident.DeviceInformation.Line1.Text = "Hart-Transmitter"
        'set ToolTipText
        ident.DeviceInformation.Line1.ToolTipText = "ToolTipText of Device"

        'set label
        ident.DeviceInformation.Line2.Label = "Description:"
        'set text
        ident.DeviceInformation.Line2.Text = "Hart Device"
        'set ToolTipText
        ident.DeviceInformation.Line2.ToolTipText = "ToolTipText of Description"

        'set label
        ident.DeviceInformation.Line3.Label = "Device specific:"
        'set text
        ident.DeviceInformation.Line3.Text = ""
        'set ToolTipText
        ident.DeviceInformation.Line3.ToolTipText = "ToolTipText of device specific"
    End Sub

    ''' <summary>
    ''' Serves as the divisor of 100 in the width computation below, which turns that computation
    ''' into a percentage of the control width; it bounds no height here.
    ''' </summary>
    Private Const cNavigationAreaMinHeight As Int32 = 100
    Private Sub InitializeNavigationArea()
        Dim nav As CNavigationArea = Me.NavigationArea
        If nav Is Nothing Then Exit Sub

        ' The navigation area gets 20 percent of the control width, using integer division. A
        ' control 750 pixels wide gives 750*20 = 15000, and 15000 \ 100 = 150 pixels. The width is
        ' taken once, at construction.
        nav.Width = (Me.Width * 20) \ cNavigationAreaMinHeight
    End Sub
    Private Sub InitializeStatusBar()
    End Sub
    ''' <summary>
    ''' Runs every area initializer inside one suspended layout, so the many property changes cause
    ''' a single layout pass. The Finally guarantees the three SuspendLayout calls are matched even
    ''' if an initializer throws.
    ''' </summary>
    Private Sub InitializeAreas()

        SuspendCompleteLayout()
        Try
            '-- initialize identification area
            InitializeIdentArea()

            '-- initialize menubar
            InitializeMenuBar()

            '-- initialize toolbar
            InitializeToolBar()

            '-- initialize navigation area
            InitializeNavigationArea()

            '-- initialize status bar
            InitializeStatusBar()

            '-- initialize splitters
            InitializeSplitter()
            ' The overlay panel is added last and brought to the front, so it covers all areas
            ' until InitializationCompleted hides it. While it is visible, the Layout handler
            ' stretches it over the whole control.
            Me.Controls.Add(m_pnlOverlay)
            m_pnlOverlay.Name = "Overlay"
            m_pnlOverlay.BackColor = SystemColors.Control
            m_pnlOverlay.BringToFront()

        Finally
            ResumeCompleteLayout()
        End Try

    End Sub
#End Region

#Region "Register And Deregister Colleagues"
    ''' <summary>
    ''' Depth-first walk over a control collection: each control whose type derives from
    ''' CGUIColleague gets this control as its Mediator. Any control with children is descended
    ''' into, so colleagues nested inside panels are found too. IsSubclassOf is False for the exact
    ''' CGUIColleague type, so only derived colleague types are registered.
    ''' </summary>
    Private Sub RegisterColleagues(ByVal aControls As System.Windows.Forms.Control.ControlCollection)
        Dim lcColleague As CGUIColleague
        Dim lcEnumCtrls As System.Windows.Forms.Control
        For Each lcEnumCtrls In aControls
            '--- register componentes
            If lcEnumCtrls.GetType.IsSubclassOf(GetType(CGUIColleague)) Then
                lcColleague = CType(lcEnumCtrls, CGUIColleague)
                If Not lcColleague Is Nothing Then
                    lcColleague.Mediator = Me
                End If
            End If
            ' Recursion reaches controls at any nesting depth and ends at controls whose
            ' HasChildren is False.
            If lcEnumCtrls.HasChildren Then
                Me.RegisterColleagues(lcEnumCtrls.Controls)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Uses the same traversal and type test as RegisterColleagues but calls Deregister for each
    ''' colleague. It runs at the start of DeregisterAndDispose, while the areas still exist.
    ''' </summary>
    Private Sub DeregisterColleagues(ByVal aControls As System.Windows.Forms.Control.ControlCollection)
        Dim lcColleague As CGUIColleague
        Dim lcEnumCtrls As System.Windows.Forms.Control
        For Each lcEnumCtrls In aControls
            '--- deregister componentes
            If lcEnumCtrls.GetType.IsSubclassOf(GetType(CGUIColleague)) Then
                lcColleague = CType(lcEnumCtrls, CGUIColleague)
                If Not lcColleague Is Nothing Then
                    Me.Deregister(lcColleague)
                End If
            End If
            If lcEnumCtrls.HasChildren Then
                Me.DeregisterColleagues(lcEnumCtrls.Controls)
            End If
        Next
    End Sub
#End Region

#Region " Initialize / Terminate "

    ''' <summary>
    ''' Colleagues are registered before InitializeAreas runs, so every area already has this
    ''' control as Mediator when the areas are set up and when InitGUIControl later sends them data.
    ''' </summary>
    Private Sub InitializePattern()

        '-- register control of the pattern mediator
        RegisterColleagues(Me.Controls)

    End Sub

    Private Sub PostInitializeComponent()

        InitializePattern()

        '-- initializes all control in this user control
        InitializeAreas()

    End Sub

    ''' <summary>
    ''' Guards DisposeAreas against repeated work. It is set True first and reset to False only when
    ''' some area is still not disposed after its Dispose call, so a later call tries again.
    ''' </summary>
    Private m_AreasDisposed As Boolean = False
    ''' <summary>
    ''' Disposes each area and border panel that exists and is not yet disposed, then checks
    ''' IsDisposed again; one area that stays undisposed leaves m_AreasDisposed False. When present,
    ''' the overlay is always removed from Controls and disposed.
    ''' </summary>
    Private Sub DisposeAreas()
        If m_AreasDisposed Then Exit Sub
        m_AreasDisposed = True

        '-- dispose identification area
        Dim identArea As CIdentArea = Me.IdentificationArea
        If Not identArea Is Nothing Then
            If Not identArea.IsDisposed Then
                identArea.Dispose()
                If Not identArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose menu bar
        Dim menuBarArea As CMenuBar = Me.MenuBar
        If Not menuBarArea Is Nothing Then
            If Not menuBarArea.IsDisposed Then
                menuBarArea.Dispose()
                If Not menuBarArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose tool bar
        Dim toolBarArea As CToolBar = Me.ToolBar
        If Not toolBarArea Is Nothing Then
            If Not toolBarArea.IsDisposed Then
                toolBarArea.Dispose()
                If Not toolBarArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose navigation area
        Dim navArea As CNavigationArea = Me.NavigationArea
        If Not navArea Is Nothing Then
            If Not navArea.IsDisposed Then
                navArea.Dispose()
                If Not navArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose application area
        Dim applArea As CApplicationArea = Me.ApplicationArea
        If Not applArea Is Nothing Then
            If Not applArea.IsDisposed Then
                applArea.Dispose()
                If Not applArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose action area
        Dim actionAreaCtrl As CActionArea = Me.ActionArea
        If Not actionAreaCtrl Is Nothing Then
            If Not actionAreaCtrl.IsDisposed Then
                actionAreaCtrl.Dispose()
                If Not actionAreaCtrl.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose status bar
        Dim statusBarArea As CStatusBar = Me.StatusBar
        If Not statusBarArea Is Nothing Then
            If Not statusBarArea.IsDisposed Then
                statusBarArea.Dispose()
                If Not statusBarArea.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose splitter
        Dim splClass As Splitter = Me.Splitter
        If Not splClass Is Nothing Then
            If Not splClass.IsDisposed Then
                splClass.Dispose()
                If Not splClass.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose panels
        Dim actionTopBorderPanel As Panel = Me.ActionAreaTopBorder
        If Not actionTopBorderPanel Is Nothing Then
            If Not actionTopBorderPanel.IsDisposed Then
                actionTopBorderPanel.Dispose()
                If Not actionTopBorderPanel.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose panels
        Dim identAreaBottomBorder As Panel = Me.IdentificationAreaBottomBorder
        If Not identAreaBottomBorder Is Nothing Then
            If Not identAreaBottomBorder.IsDisposed Then
                identAreaBottomBorder.Dispose()
                If Not identAreaBottomBorder.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose panel
        Dim middlePanel As Panel = Me.MiddleAreasPanel
        If Not middlePanel Is Nothing Then
            If Not middlePanel.IsDisposed Then
                middlePanel.Dispose()
                If Not middlePanel.IsDisposed Then m_AreasDisposed = False
            End If
        End If

        '-- dispose panel
        Dim mainPanel As Panel = Me.GuiControlPanel
        If Not mainPanel Is Nothing Then
            If Not mainPanel.IsDisposed Then
                mainPanel.Dispose()
                If Not mainPanel.IsDisposed Then m_AreasDisposed = False
            End If
        End If
        ' The overlay is detached from Controls before Dispose, whatever m_AreasDisposed says.
        If Not m_pnlOverlay Is Nothing Then
            Me.Controls.Remove(m_pnlOverlay)
            m_pnlOverlay.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Teardown order: colleagues are deregistered while the areas still exist, then the areas are
    ''' disposed, then the restart timer is disposed. Finally the references to the data server,
    ''' mirror and nodes are dropped and the pending action and edit-protection state are cleared.
    ''' </summary>
    Private Sub DeregisterAndDispose()
        DeregisterColleagues(Me.Controls)

        DisposeAreas()

        ' Disposing the restart timer stops a pending one-second tick, which would otherwise read
        ' m_SelectedNavigationNode after it is set to Nothing below.
        If Not m_ReStartCyclicRefreshTimer Is Nothing Then
            m_ReStartCyclicRefreshTimer.Dispose()
        End If
        m_ReStartCyclicRefreshTimer = Nothing

        m_GUIMirror = Nothing
        m_GUIDataServer = Nothing
        m_NavigationRootNode = Nothing
        m_DataSetRootNode = Nothing
        m_SelectedNavigationNode = Nothing
        m_ParameterActionId = String.Empty
        m_ParameterInAction = Nothing
        ' Only the list is cleared here; CloseGUIControls has already reset the ProtectedByEdit
        ' flags of these parameters before it calls this method.
        m_ParametersProtectedByEdit.Clear()
    End Sub


#Region "GUI Platform Utilities"

    ''' <summary>
    ''' Reads the AssemblyTitle attribute. When the assembly has none, GetCustomAttribute returns
    ''' Nothing, reading Title throws, and the Catch falls back to the simple assembly name.
    ''' TraceMessage and TraceException use the result as the prefix of each trace line.
    ''' </summary>
    Private Function GetAssemblyTitle(ByVal aAssembly As System.Reflection.Assembly) As String
        Dim assemblyTitleAttribute As System.Reflection.AssemblyTitleAttribute
        Try
            'get
            assemblyTitleAttribute = CType(Attribute.GetCustomAttribute(aAssembly, GetType(System.Reflection.AssemblyTitleAttribute)), System.Reflection.AssemblyTitleAttribute)
            'compute
            Return assemblyTitleAttribute.Title
        Catch
            Return aAssembly.GetName.Name
        End Try
    End Function

    ''' <summary>
    ''' Uses the same fallback for the executing assembly, falling back to the name of the assembly
    ''' that defines the runtime type of this instance.
    ''' </summary>
    Private Function GetMyAssemblyTitle() As String
        Dim assemblyTitleAttribute As System.Reflection.AssemblyTitleAttribute
        Try
            'get
            assemblyTitleAttribute = CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(System.Reflection.AssemblyTitleAttribute)), System.Reflection.AssemblyTitleAttribute)
            'compute
            Return assemblyTitleAttribute.Title
        Catch ex As Exception
            Return Me.GetType.Assembly.GetName.Name
        End Try
    End Function

#End Region

#End Region

#Region "Resume Layout"

    ''' <summary>
    ''' Suspends the outer panel, the middle panel and the control itself. Each call must be paired
    ''' with ResumeCompleteLayout, which both callers guarantee with Try/Finally.
    ''' </summary>
    Private Sub SuspendCompleteLayout()
        pnlGUIControl.SuspendLayout()
        pnlMiddle.SuspendLayout()
        Me.SuspendLayout()
    End Sub

    ''' <summary>
    ''' ResumeLayout without arguments performs any pending layout, so all changes made while
    ''' suspended are applied in one pass.
    ''' </summary>
    Private Sub ResumeCompleteLayout()
        pnlGUIControl.ResumeLayout()
        pnlMiddle.ResumeLayout()
        Me.ResumeLayout()
    End Sub

#End Region

#Region "Property Initialization"

    ''' <summary>
    ''' Applies each entry of the GUI configuration table to the layout. A recognized key sets
    ''' bConfigurationValid only when its value parses, and an unrecognized key sets
    ''' isUnknonKeyWord. After each entry, an unknown key is traced as a warning and a known key
    ''' with an unusable value as an error, both naming the table and the key. Processing always
    ''' continues with the next entry.
    ''' </summary>
    Private Sub SetConfiguration(ByVal aConfEntries As Hashtable, ByVal applPath As String)
        '--- with this method, the following elements can be specified
        '    by configuration:
        '       - background color
        '       - frame width
        '---
        SuspendCompleteLayout()
        Try
            Dim sKey As String
            For Each sKey In aConfEntries.Keys
                ' Values are converted with ToString and trimmed, so a value such as " 4 " still
                ' parses.
                Dim value As String = aConfEntries(sKey).ToString.Trim
                Dim bConfigurationValid As Boolean = False
                Dim isUnknonKeyWord As Boolean = False

                Select Case sKey

                    Case "BACKCOLOR"
                        ' An empty Color from the helper counts as unparsable and leaves the back
                        ' color unchanged. A valid color also recolors the borders and splitter
                        ' through the BackColorChanged handler.
                        Dim configColor As Color = CGUIHelpers.ColorFromConfiguration(value)
                        If Not configColor.IsEmpty Then
                            Me.BackColor = configColor
                            bConfigurationValid = True
                        End If

                    Case "FRAME_WIDTH"
                        Try
                            ' Sets equal dock padding on all four sides of the control. A
                            ' non-numeric value throws, the exception is swallowed, and the entry
                            ' is reported as invalid.
                            Me.DockPadding.All = Integer.Parse(value)
                            bConfigurationValid = True
                        Catch ex As Exception
                        End Try

                    ' Comma-separated list of up to four integers: identification bottom border
                    ' height, middle area top padding, action area top border height and middle
                    ' area bottom padding. One value applies to all four; with two or three values
                    ' the missing ones stay 0. Example: "6,2" gives identification border 6,
                    ' middle top padding 2, action border 0 (hidden) and middle bottom padding 0.
                    Case "HOR_AREA_SPACE"
                        ' Identification bottom border; Middle area top border; Action area top border; Middle area bottom border
                        Dim intIdentContBorderBottomOrderNumber As Integer ' Horizontal space between Identification area an the control area
                        Dim intContentActionTopBorderOrderNumber As Integer ' Horizontal space between the control and the action area
                        Dim intContentTopBorderOrderNumber As Integer ' Horizontal space between the identification area and the control area
                        Dim intContentBottomBorderOrderNumber As Integer ' Horizontal space between the control and the action area
                        Dim sortedaval As String = value
                        ' String.Split always returns at least one element, so nvar is never 0
                        ' here, even for an empty value.
                        Dim aval() As String = sortedaval.Split(","c)
                        Dim nvar As Integer = aval.Length
                        '1 - 4 numbers are permitted
                        If nvar >= 1 Then
                            Try
                                'identifications-, control- and actionarea border order is the same
                                intIdentContBorderBottomOrderNumber = Integer.Parse(aval(0))
                                If nvar = 1 Then
                                    'All sides of Middle Area become the order number of the 1. Value
                                    intContentTopBorderOrderNumber = intIdentContBorderBottomOrderNumber
                                    intContentActionTopBorderOrderNumber = intIdentContBorderBottomOrderNumber
                                    intContentBottomBorderOrderNumber = intIdentContBorderBottomOrderNumber
                                Else
                                    If nvar > 1 Then
                                        intContentTopBorderOrderNumber = Integer.Parse(aval(1))
                                    End If
                                    If nvar > 2 Then
                                        intContentActionTopBorderOrderNumber = Integer.Parse(aval(2))
                                    End If
                                    If nvar > 3 Then
                                        intContentBottomBorderOrderNumber = Integer.Parse(aval(3))
                                    End If
                                End If
                                ' Reached only when every value present has parsed. A parse error
                                ' leaves the values read so far in place and 0 for the rest.
                                bConfigurationValid = True
                            Catch ex As Exception
                            End Try
                        End If
                        ' These assignments run whether parsing succeeded or not. A height of 0 or
                        ' less also hides the matching border panel.
                        pnlIdentBottomBorder.Height = intIdentContBorderBottomOrderNumber
                        pnlIdentBottomBorder.Visible = (intIdentContBorderBottomOrderNumber > 0)
                        pnlActionTopBorder.Height = intContentActionTopBorderOrderNumber
                        pnlActionTopBorder.Visible = (intContentActionTopBorderOrderNumber > 0)
                        pnlMiddle.DockPadding.Top = intContentTopBorderOrderNumber
                        pnlMiddle.DockPadding.Bottom = intContentBottomBorderOrderNumber

                    ' Width of Splitter1 in pixels; a value that is not an integer is reported as
                    ' invalid.
                    Case "SPLITTER_WIDTH"
                        Try
                            Splitter1.Width = Integer.Parse(value)
                            bConfigurationValid = True
                        Catch ex As Exception
                        End Try

                    ' Kept only so the key is accepted. Any value that parses as Boolean counts as
                    ' valid, True merely traces that the setting is ignored, and a non-Boolean
                    ' value is reported as invalid.
                    Case "OLD_CYCLIC_REFRESH"
                        Try
                            Dim bValue As Boolean = Boolean.Parse(value)
                            If bValue Then TraceMessage("Setting OLD_CYCLIC_REFRESH is no longer supported. Setting is ignored.",
                                System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Information)
                            bConfigurationValid = True
                        Catch ex As Exception
                        End Try

                    Case "ONLINE_AUTO_ACTION"
                        Try
                            ' The name is matched case-insensitively against the OnlineAutoAction
                            ' names, so "loadonce" selects LoadOnce. A name outside the enum
                            ' throws and is reported as invalid, and the previous value stays.
                            m_OnlineAutoAction = CType([Enum].Parse(GetType(OnlineAutoAction), value, True), OnlineAutoAction)
                            bConfigurationValid = True
                        Catch ex As Exception
                        End Try

                    Case Else
                        isUnknonKeyWord = True

                End Select

                If Not bConfigurationValid Then
                    ' The table name in the messages is the name of the GUITable enum member, the
                    ' same name SetGUIConfiguration uses to fetch the entries.
                    Dim key As String = [Enum].GetName(GetType(TableNames), TableNames.GUITable)
                    If isUnknonKeyWord Then
                        TraceMessage(String.Format(CGUIMessages.Item(CGUIMessages.Keys.UnSupportedKeywordInTable), key, sKey), System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Warning)
                    Else
                        TraceMessage(String.Format(CGUIMessages.Item(CGUIMessages.Keys.InvalidConfigInTable), key, sKey), System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Error)
                    End If
                End If
            Next

        Finally
            ResumeCompleteLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the table named after TableNames.GUITable; a missing or empty table leaves the
    ''' designer layout untouched.
    ''' </summary>
    Private Sub SetGUIConfiguration(ByVal aDataServer As IGUIDataServer)
        Dim entries As Hashtable
        entries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.GUITable))
        If Not entries Is Nothing AndAlso entries.Count > 0 Then
            Dim mirror As IGUIMirror = aDataServer.Mirror
            SetConfiguration(entries, mirror.Environment.ApplicationPath)
        End If
    End Sub

    ''' <summary>
    ''' Reads only KEEP_CYCLING from the main table. The value is accepted only when it equals True
    ''' or False, ignoring case. Any other value, a missing key, a missing table or an empty table
    ''' keeps m_KeepCycling as it is (False by default).
    ''' </summary>
    Private Sub SetMainConfiguration(ByVal aDataServer As IGUIDataServer)
        Dim entries As Hashtable = aDataServer.GetMainTableEntries
        If Not entries Is Nothing Then
            If entries.Count < 1 Then Exit Sub
            If Not entries.ContainsKey("KEEP_CYCLING") Then Exit Sub
            Dim sValue As String = entries.Item("KEEP_CYCLING").ToString
            If [String].Compare(sValue, [Boolean].FalseString, True) = 0 _
 Or [String].Compare(sValue, [Boolean].TrueString, True) = 0 Then
                ' CBool on a string accepts the Boolean names, and the comparison above has
                ' already ensured the value is one of them.
                m_KeepCycling = CBool(sValue)
            End If
        End If
    End Sub

#End Region

#Region "Change Communication State"

    ''' <summary>
    ''' Unknown is the starting value, so the first SetCommunication call is never skipped as a
    ''' repeat, whichever state it requests.
    ''' </summary>
    Private Enum CommunicationState
        Unknown
        Inactive
        Active
    End Enum

#End Region

#Region "Datamodel Changed"

    ''' <summary>
    ''' Nesting counter for GuiDisable and GuiEnable. The DoGuiDisable event is sent only on the
    ''' step from 0 to 1, and DoGuiEnable only on the step from 1 to 0.
    ''' </summary>
    Private m_nDisable As Integer
    ''' <summary>
    ''' Lock counter kept by GuiLock and GuiUnLock. GuiLock increments only from 0, so the value is
    ''' either 0 or 1. ExecOnlineAutoAction does nothing while it is not 0.
    ''' </summary>
    Private m_nLocked As Integer
    ''' <summary>
    ''' Root of the tree shown in the navigation area, fetched with FunctionId; GetGUIDataSetState
    ''' reads its State.
    ''' </summary>
    Private m_NavigationRootNode As IGUINavigationNode
    ''' <summary>
    ''' Root of the whole data set, fetched without a function id. Node states are refreshed from
    ''' here, and the ReadAll and WriteAll requests work on this node.
    ''' </summary>
    Private m_DataSetRootNode As IGUINavigationNode

#Region "State Aspect"

    ''' <summary>
    ''' Resolves the key to a group through the mirror and stores it as m_SelectedNavigationNode
    ''' before broadcasting, so later toolbar, read, write and cyclic actions use the new node.
    ''' Returns True only when DataExchange reports Done.
    ''' </summary>
    Private Function AfterGUISelectedNode(ByVal aSelectedNodeKey As String) As Boolean
        Dim eventData As CNavigationAreaEventData
        eventData = New CNavigationAreaEventData(INavigationAreaEventId.ChangedGuiSelectedNode, m_GUIDataServer)
        m_SelectedNavigationNode = m_GUIMirror.GetGroup(aSelectedNodeKey)

        eventData.NavigationNode = m_SelectedNavigationNode
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends an event asking for the given node to be selected. InitGUIControl uses it on the
    ''' navigation root and fails the whole initialization when it does not report Done.
    ''' </summary>
    Private Function SelectNode(ByVal aSelectedNode As IGUINavigationNode) As Boolean
        Dim navEventData As CNavigationAreaEventData
        navEventData = New CNavigationAreaEventData(INavigationAreaEventId.SelectNavigationNode, m_GUIDataServer)
        navEventData.NavigationNode = aSelectedNode
        If DataExchange(navEventData, Nothing) = CGUIEventData.eResult.Done Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Broadcasts that node states have changed, with no node or data server attached.
    ''' </summary>
    Private Function ChangedGUIUpdateNodeStates() As Boolean
        '-- send event data
        Dim eventData As CNavigationAreaEventData
        eventData = New CNavigationAreaEventData(INavigationAreaEventId.ChangedGuiUpdateNodeStates)
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Recomputes the states of the given node through UpdateNodeState and then broadcasts the
    ''' change. A Nothing node returns False without broadcasting.
    ''' </summary>
    Private Function UpdateNodeStates(ByVal aNode As IGUINavigationNode) As Boolean
        '-- validate selected node
        If aNode Is Nothing Then Return False

        ' method will not be notified in case of mirroring 
        aNode.UpdateNodeState()

        '-- send event data
        Return ChangedGUIUpdateNodeStates()
    End Function

    ''' <summary>
    ''' aCyclicUpdate travels in the event's CyclicUpdate field: SetCyclicRefreshDone passes True
    ''' while a cycle continues and False on its last step.
    ''' </summary>
    Private Function UpdateParameterStates(ByVal aCyclicUpdate As Boolean) As Boolean
        '-- send event data
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiUpdateParameterStates)
        eventData.CyclicUpdate = aCyclicUpdate
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Announces that a parameter action has ended. SetParameterActionDone calls it both for its
    ''' own pending action and for empty or foreign ids.
    ''' </summary>
    Private Function UpdateParameterActionDone() As Boolean
        '-- send event data
        Dim eventData As CApplAreaEventData
        eventData = New CApplAreaEventData(IApplAreaEventId.ChangedParameterActionDone)
        Dim bOK As Boolean = (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
        Return bOK
    End Function

#End Region

    '--- area data
    Private Sub SetIdentificationData(ByVal aDataServer As IGUIDataServer)
        '--- initialize identification data (static text)
        Dim eventData As CIdentEventData
        ' The identification configuration table travels inside the event, together with the data
        ' server.
        eventData = New CIdentEventData(IdentAreaEventId.SetIdentificationData, aDataServer)
        Dim configEntries As Hashtable
        configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.IdentificationTable))
        eventData.ConfigurationEntries = configEntries
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

    Private Sub SetIdentificationLanguage(ByVal aDataServer As IGUIDataServer)
        Dim eventData As CIdentEventData
        ' Sends the same identification table as SetIdentificationData, but under the
        ' language-change event id, when SetGUILanguage runs.
        eventData = New CIdentEventData(IdentAreaEventId.ChangedGUISetIdentificationLanguage, aDataServer)
        Dim configEntries As Hashtable
        configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.IdentificationTable))
        eventData.ConfigurationEntries = configEntries
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

    Private Sub SetToolbarData(ByVal aDataServer As IGUIDataServer)
        '--- initialize toolbar data (static text)
        Dim isFunctionCallPrintable As Boolean = aDataServer.Mirror.IsFunctionPrintable(FunctionCall)
        Dim toolbarEventData As CToolBarEventData
        toolbarEventData = New CToolBarEventData(IToolBarEventId.SetToolBarData, aDataServer _
    , isFunctionCallPrintable, IsOnline)
        Dim configEntries As Hashtable
        configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.ToolBarTable))
        toolbarEventData.ConfigurationEntries = configEntries
        If DataExchange(toolbarEventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

    ''' <summary>
    ''' Without a navigation root nothing is sent to the navigation area; the missing root is logged
    ''' through the mirror environment and traced.
    ''' </summary>
    Private Sub SetNavigationData(ByVal aDataServer As IGUIDataServer, ByVal aNavigationRootNode As IGUINavigationNode)
        If Not aNavigationRootNode Is Nothing Then
            '--- initialize navigation data (static text)
            Dim navEventData As CNavigationAreaEventData
            'The data to be passed is a NavigationRoot Object, because only this should be known in the GUI 
            navEventData = New CNavigationAreaEventData(INavigationAreaEventId.SetNavigationData, aDataServer, Me.IsOnline)
            Dim configEntries As Hashtable
            configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.NavigationTable))
            navEventData.ConfigurationEntries = configEntries
            navEventData.NavigationNode = aNavigationRootNode

            If DataExchange(navEventData, Nothing) = CGUIEventData.eResult.Done Then
            Else
            End If
        Else
            aDataServer.Mirror.Environment.LogErrorMessage("No navigation nodes!")
            TraceMessage("No navigation nodes!", System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Information)
        End If
    End Sub

    Private Sub SetApplicationData(ByVal aDataServer As IGUIDataServer)
        '--- initialize application data (static text)
        Dim appAreaData As IGUIApplicationArea = aDataServer.ApplicationData
        Dim applEventData As CApplAreaEventData
        applEventData = New CApplAreaEventData(IApplAreaEventId.SetApplicationAreaData, appAreaData, Me.IsOnline)
        Dim configEntries As Hashtable
        configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.ApplicationAreaTable))
        applEventData.ConfigurationEntries = configEntries
        If DataExchange(applEventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

    Private Sub SetActionAreaData(ByVal aDataServer As IGUIDataServer)
        '--- initialize action area
        Dim eventData As CActionAreaEventData
        ' The action area receives the data server, the online flag and its configuration table.
        eventData = New CActionAreaEventData(IActionAreaEventId.SetActionAreaData, aDataServer, Me.IsOnline)
        Dim configEntries As Hashtable
        configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.ActionAreaTable))
        eventData.ConfigurationEntries = configEntries
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

    ''' <summary>
    ''' Skipped entirely when there is no status bar. Otherwise GetStatusBarData fills the panel
    ''' data before the configuration table is attached and the event is sent.
    ''' </summary>
    Private Sub SetStatusBarData(ByVal aDataServer As IGUIDataServer)
        If Not Me.StatusBar Is Nothing Then
            'if StatusBar is available
            '--- initialize status bar data (static text)
            Dim statusBarEventData As CStatusBarEventData
            statusBarEventData = New CStatusBarEventData(IStatusBarEventId.SetStatusBarData, Me.StatusBar.Panels)
            GetStatusBarData(statusBarEventData)
            Dim configEntries As Hashtable
            configEntries = aDataServer.GetTableEntries([Enum].GetName(GetType(TableNames), TableNames.StatusBarTable))
            statusBarEventData.ConfigurationEntries = configEntries
            If DataExchange(statusBarEventData, Nothing) = CGUIEventData.eResult.Done Then
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a status bar the function ends without a Return and yields the Boolean default,
    ''' False.
    ''' </summary>
    Private Function SetStatusBarLanguage(ByVal aDataServer As IGUIDataServer) As Boolean
        If Not Me.StatusBar Is Nothing Then
            'if StatusBar is available
            '--- initialize status bar data (static text)
            Dim statusBarEventData As CStatusBarEventData
            statusBarEventData = New CStatusBarEventData(IStatusBarEventId.ChangedGuiSetStatusBarLanguage, Me.StatusBar.Panels)
            GetStatusBarData(statusBarEventData)

            Return DataExchange(statusBarEventData, Nothing) = CGUIEventData.eResult.Done
        End If
    End Function

    ''' <summary>
    ''' Sent last by SetGUILanguage, after the identification and status bar texts, and carries the
    ''' new language id.
    ''' </summary>
    Private Function SetCommonLanguage(ByVal aDataServer As IGUIDataServer, ByVal aLanguageId As Integer) As Boolean
        '--- last things to do, change language in navigation tree
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiSetCommonLanguage, aDataServer)
        eventData.LanguageId = aLanguageId
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

    ''' <summary>
    ''' m_UserLevel is taken from the event data after the exchange, not from the argument. The
    ''' level the event holds afterwards is the one TriggerUpload and StartCycle check readability
    ''' against.
    ''' </summary>
    Private Function SetUserLevel(ByVal aUserLevel As Integer) As Boolean
        Dim eventData As CGUIControlEventData
        eventData = New CGUIControlEventData(IGUIEventId.SetGuiUserLevel, aUserLevel)
        Dim bOK As Boolean = (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
        m_UserLevel = eventData.UserLevel
        Return bOK
    End Function

    ''' <summary>
    ''' Only broadcasts the role; no field here keeps it.
    ''' </summary>
    Private Function SetFDTUserRole(ByVal aFDTUserRole As UserRoleStates) As Boolean
        Dim eventData As New CGUIControlEventData(IGUIEventId.SetGuiFDTUserRole, aFDTUserRole)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

    ''' <summary>
    ''' Switches communication on or off. A request for the state already in effect returns True at
    ''' once without any event, so repeated calls do not retrigger the auto action. Going inactive
    ''' first finishes a pending read or write as done, stops any cyclic refresh and hides the
    ''' progress display. Then the change is broadcast and the online auto action is attempted,
    ''' which acts only when the new state is Active.
    ''' </summary>
    Private Function SetCommunication(ByVal aSetCommunication As Boolean) As Boolean
        If aSetCommunication Then
            If m_CurrentCommunicationState = CommunicationState.Active Then
                Return True
            End If
            m_CurrentCommunicationState = CommunicationState.Active
        Else
            If m_CurrentCommunicationState = CommunicationState.Inactive Then
                Return True
            End If
            m_CurrentCommunicationState = CommunicationState.Inactive
        End If

        If Not aSetCommunication Then
            '-- validate selected node
            If Not m_SelectedNavigationNode Is Nothing Then
                '-- has active comm?
                If (Me.ToolBar.Buttons.Item(ToolBarButtons.ReadParameter).Pushed) Then
                    SetReadWriteActionDone(True, InvokeId)
                End If
                If (Me.ToolBar.Buttons.Item(ToolBarButtons.WriteParameter).Pushed) Then
                    SetReadWriteActionDone(False, InvokeId)
                End If
            End If
            ' Any registered cycle leads to a stop request for the cycle of the selected node.
            If m_CyclicRefreshIds.Count > 0 Then
                StopCyclicRefresh()
            End If

            '-- hide progress bar and interrupt button
            SetProcessProgress(InvokeId, -1, False)
        End If

        '-- send event data
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiCommunication, aSetCommunication)
        Dim bOK As Boolean = (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)

        ' Called in both directions; its conditions require CommunicationState.Active, so after
        ' switching off it does nothing.
        ExecOnlineAutoAction()

        Return bOK
    End Function

    Private Function SetConnectionState(ByVal aConnectionState As ConnectionStates) As Boolean
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiConnenctionState, aConnectionState)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

    Private Function SetCommunicationInProgressState(ByVal aCommunicationInProgressState As CommunicationInProgressStates) As Boolean
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiCommunicationInProgressState, aCommunicationInProgressState)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function


    ''' <summary>
    ''' Unlike the other state setters, only an explicit Failed result returns False here; any other
    ''' result continues. States that allow reading or uploading lock the GUI if it is not locked
    ''' yet. Other states leave the lock as it is, and nothing here unlocks it.
    ''' </summary>
    Private Function SetDataSourceState(ByVal aDataSourceState As DataSourceStates) As Boolean
        Dim eventData As CGUIControlEventData
        eventData = New CGUIControlEventData(IGUIEventId.ChangedGuiDataSourceState, aDataSourceState)
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Failed Then
            Return False
        End If
        Select Case aDataSourceState
            Case DataSourceStates.Read, DataSourceStates.ReadWrite, DataSourceStates.Upload, DataSourceStates.UploadDownload
                ' GuiLock also checks the counter itself; this check just skips the call when the
                ' GUI is already locked.
                If m_nLocked = 0 Then
                    ' block demanded in case of data upload or if read access is possible
                    GuiLock()
                End If
        End Select
        Return True
    End Function

    Private Function SetInstanceDataSetState(ByVal aInstanceDataSetState As InstanceDataSetStates) As Boolean
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiInstanceDataSetState, aInstanceDataSetState)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

    Private Function SetDeviceDiagnosisState(ByVal aDeviceDiagnosisState As DeviceDiagnosisStates) As Boolean
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiDeviceDiagnosisState, aDeviceDiagnosisState)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

    ''' <summary>
    ''' Progress of cyclic transfers is not shown: with aIsCyclic set, the method returns True
    ''' without sending an event. A percent of -1 is the value SetCommunication sends to hide the
    ''' progress display.
    ''' </summary>
    Private Function SetProcessProgress(ByVal aCommInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean) As Boolean

        If aIsCyclic Then
            Return True
        End If
        '-- send event data
        Dim eventData As New CGUIControlEventData(IGUIEventId.ChangedGuiProcessProgress, aPercent)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)

    End Function

#End Region

#Region "Update Parameter And Node States"
    ''' <summary>
    ''' Both updates always run, because And does not short-circuit; the result is True only when
    ''' both succeed.
    ''' </summary>
    Private Function CyclicUpdateParameterAndNodeStates(ByVal aCyclicUpdate As Boolean) As Boolean
        Dim bParameterStatesOK As Boolean
        bParameterStatesOK = UpdateParameterStates(aCyclicUpdate)

        Dim bNodeStatesOK As Boolean
        bNodeStatesOK = UpdateNodeStates(m_DataSetRootNode)


        Return bParameterStatesOK And bNodeStatesOK
    End Function

    ''' <summary>
    ''' Builds a parameter action id from the GUI id, a dot and the parameter name; for example "G1"
    ''' with a parameter named "Span" gives "G1.Span". Without a parameter, the GUI id alone is
    ''' returned.
    ''' </summary>
    Private Function GetGuiNodeParameterId(ByVal aGuiId As String, ByVal aNode As IGUINavigationNode, ByVal aParameter As IGUIParameter) As String
        If Not aParameter Is Nothing Then
            '--- GUI initiated process on data base
            Return aGuiId & "." & aParameter.Name
        End If

        Return aGuiId
    End Function

#End Region

#Region "Do Parameter Action"
    ''' <summary>
    ''' Starts a parameter action through the mirror. When the mirror accepts, the GUI is disabled
    ''' and the id and parameter are remembered; a later SetParameterActionDone with the same id
    ''' re-enables the GUI and clears them. When the mirror refuses, nothing changes.
    ''' </summary>
    Private Function DoParameterAction(ByVal aParameter As IGUIParameter) As Boolean
        '-- parameter action GUI Id (can be same or different using instance data of one GUI)
        Dim guiId As String = GetGuiNodeParameterId(InvokeId, m_SelectedNavigationNode, aParameter)
        If m_GUIMirror.DoParameterAction(guiId, aParameter) Then
            GuiDisable()
            m_ParameterActionId = guiId
            m_ParameterInAction = aParameter
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only a completion whose id equals the pending m_ParameterActionId ends the local action; an
    ''' empty or different id only broadcasts the completion. Example: with "G1.Span" pending, a
    ''' callback for "G1.Zero" leaves the GUI disabled and the pending id in place.
    ''' </summary>
    Private Function SetParameterActionDone(ByVal astrParameterActionId As String) As Boolean
        If (astrParameterActionId = String.Empty) _
        OrElse (m_ParameterActionId <> astrParameterActionId) Then
            Return UpdateParameterActionDone()
        Else
            ' GuiEnable balances the GuiDisable in DoParameterAction, and the parameter loses its
            ' edit protection before the pending state is cleared.
            ResetParametersProtectedByEdit(m_ParameterInAction)
            GuiEnable()
            m_ParameterActionId = String.Empty
            m_ParameterInAction = Nothing
            Dim bOK As Boolean = True
            If Not UpdateParameterActionDone() Then
                bOK = False
            End If
            ' CheckExitGUIControlsAfterCommFinished returns False, so the online auto action is
            ' attempted after every completed action.
            If Not CheckExitGUIControlsAfterCommFinished() Then
                ExecOnlineAutoAction()
            End If
            Return bOK
        End If
    End Function

    Private Function SetDoParameterAction() As Boolean
        Dim eventData As New CApplAreaEventData(IApplAreaEventId.ChangedDoParameterAction)
        Return (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
    End Function

#End Region

#Region "Read Write Node Parameter"
    ''' <summary>
    ''' Starts a group read or write of a node through the mirror, optionally with its child nodes.
    ''' If the mirror refuses, it returns False and changes nothing. On success the node records the
    ''' invoke id and the GUI is disabled until SetReadWriteActionDone re-enables it. A successful
    ''' read also drops every edit protection collected during cyclic refresh.
    ''' </summary>
    Private Function ReadWriteGroupParameter(ByVal aToolbarButton As CToolBarButton, ByVal aReadRequest As Boolean, ByVal aNode As IGUINavigationNode, ByVal astrAspect As String, ByVal aWithChilds As Boolean) As Boolean
        '-- validate selected node
        If aNode Is Nothing Then Return False

        Dim nodeKey As String = aNode.Key
        Dim commInvokeId As String = InvokeId

        '-- read or write action
        If aReadRequest Then
            If Not m_GUIMirror.ReadGroupParameter(commInvokeId, nodeKey, astrAspect, aWithChilds) Then
                Return False
            End If
            ResetParametersProtectedByEdit()
        Else
            If Not m_GUIMirror.WriteGroupParameter(commInvokeId, nodeKey, astrAspect, aWithChilds) Then
                Return False
            End If

        End If

        '-- don't change button in toolbar but follow the bconnenctionstate state.
        aNode.SetCommRequestedByGuiId(commInvokeId)

        GuiDisable()
        Return True
    End Function

    ''' <summary>
    ''' Completes a read or write. A write drops the edit protections, the GUI is enabled once to
    ''' balance ReadWriteGroupParameter, and the toolbar button travels in the
    ''' ChangedReadWriteActionDone event. The auto action is then attempted, which is how
    ''' LoadOnceCycle starts its cycle after the initial upload.
    ''' </summary>
    Private Function SetReadWriteActionDone(ByVal aReadRequest As Boolean, ByVal astrCommRequestedByGuiId As String) As Boolean
        Dim tlbButton As CToolBarButton
        If aReadRequest Then
            tlbButton = Me.ToolBar.Buttons.Item(ToolBarButtons.ReadParameter.ToString)
        Else
            tlbButton = Me.ToolBar.Buttons.Item(ToolBarButtons.WriteParameter.ToString)
            ResetParametersProtectedByEdit()
        End If

        '-- send event data
        Dim eventData As New CToolBarEventData(IToolBarEventId.ChangedReadWriteActionDone, tlbButton)
        GuiEnable()
        Dim bOK As Boolean = (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)

        ' Always True, so the result equals the DataExchange outcome.
        Dim bCheckExit As Boolean = True
        If Not CheckExitGUIControlsAfterCommFinished() Then
            ExecOnlineAutoAction()
        End If

        Return bOK And bCheckExit
    End Function
#End Region

#Region "Cyclic Refresh"

    ''' <summary>
    ''' Set from KEEP_CYCLING in the main table. When it is True, a cycle stopped by a change of
    ''' directory is restarted on the new node by the restart timer, and the toolbar button stays
    ''' pushed in between.
    ''' </summary>
    Private m_KeepCycling As Boolean = False
    ''' <summary>
    ''' Maps each generated cyclic refresh id, a GUID string, to its CyclicRefreshInfo.
    ''' ToggleCyclicRefresh adds the entries and they are removed when the cycle ends, so Count &gt;
    ''' 0 means a cycle is running or stopping.
    ''' </summary>
    Private m_CyclicRefreshIds As New Hashtable
    Private m_SelectedNavigationNode As IGUINavigationNode
    ''' <summary>
    ''' A value type stored boxed in the Hashtable: reading it yields a copy, so every change must
    ''' be written back with Item(key) = info.
    ''' </summary>
    Private Structure CyclicRefreshInfo
        ''' <summary>
        ''' Key of the navigation group the cycle reads; GetCyclicRefreshIdOfDir searches on it.
        ''' </summary>
        Dim NodeId As String
        ''' <summary>
        ''' Set when the GUI requested the stop, so the final GuiCyclicRefresh callback can tell a
        ''' GUI stop from a stop by the data model.
        ''' </summary>
        Dim ToBeStopped As Boolean
        ''' <summary>
        ''' Set when the selection moved away from the node; SetCyclicRefreshStopped then keeps the
        ''' button pushed for a restart when KEEP_CYCLING is on.
        ''' </summary>
        Dim DirectoryChanged As Boolean
    End Structure

    ''' <summary>
    ''' Linear search for the refresh id of a node key. Returns an empty string when none matches;
    ''' no entry uses that as a key, because keys are only added as GUID strings.
    ''' </summary>
    Private Function GetCyclicRefreshIdOfDir(ByVal aNodeId As String) As String
        If m_CyclicRefreshIds.Count > 0 Then

            Dim key As String
            For Each key In m_CyclicRefreshIds.Keys
                Dim info As CyclicRefreshInfo
                info = CType(m_CyclicRefreshIds.Item(key), CyclicRefreshInfo)
                If info.NodeId = aNodeId Then
                    Return key
                End If
            Next
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Starts (nMilliseconds &gt; 0) or stops (0) the cyclic refresh of a group. If the node has no
    ''' id yet, a start generates a GUID and registers it before asking the mirror, while a stop
    ''' returns True with nothing to do. If the mirror refuses a start, an id generated in this call
    ''' is removed and False is returned; if it refuses a stop, SetCyclicRefreshStopped cleans up at
    ''' once. An accepted stop only marks the entry ToBeStopped, and SetCyclicRefreshDone removes it
    ''' when the final callback arrives.
    ''' </summary>
    Private Function ToggleCyclicRefresh(ByVal nMilliseconds As Integer, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        ' Child groups are never read cyclically, whatever the caller passed.
        aReadChilds = False ' always false
        Dim cyclicRefreshId As String = GetCyclicRefreshIdOfDir(astrGroupId)

        ' gen is True when the node has no cycle yet; it decides whether a refused start must
        ' remove an id created in this call.
        Dim gen As Boolean = cyclicRefreshId = String.Empty

        If gen Then
            If nMilliseconds > 0 Then

                cyclicRefreshId = Guid.NewGuid.ToString
                Dim info As New CyclicRefreshInfo
                info.NodeId = astrGroupId
                m_CyclicRefreshIds.Add(cyclicRefreshId, info)
            Else
                '-- stop for non existent cyclic refresh id, not allowed!
                Return True
            End If
        End If

        ' A repeated start on a node that already has a cycle reuses the existing id and sends it
        ' again with the new interval.
        Dim bCyclicRefresh As Boolean = m_GUIMirror.CyclicRefreshGroupParameter(nMilliseconds, cyclicRefreshId, astrGroupId, astrAspect, aReadChilds)

        If Not bCyclicRefresh Then
            If nMilliseconds > 0 Then
                If gen Then
                    If m_CyclicRefreshIds.ContainsKey(cyclicRefreshId) Then
                        m_CyclicRefreshIds.Remove(cyclicRefreshId)
                        TraceMessage("Cyclic Refresh was rejected to start; generated CyclicRefreshId removed: " & cyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Hint)
                    End If
                End If

                Return False
            Else
                '-- stop for non existent cyclic refresh id , not allowed!
                SetCyclicRefreshStopped(cyclicRefreshId)

                Return True
            End If
        End If
        ' Accepted stop: the entry stays registered with ToBeStopped set, and it is written back
        ' because the structure was read as a copy.
        If nMilliseconds = 0 Then
            Dim info As CyclicRefreshInfo = CType(m_CyclicRefreshIds.Item(cyclicRefreshId), CyclicRefreshInfo)
            'we will stop the cycle ourself soon,but ...
            info.ToBeStopped = True
            'make sure, that only the first request is accepted
            'a delay of nMilliseconds (here 0) is sufficient!
            m_CyclicRefreshIds.Item(cyclicRefreshId) = info
            TraceMessage("Cyclic Refresh requested to stop; CyclicRefreshId = " & cyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)
        Else
            TraceMessage("Cyclic Refresh started; CyclicRefreshId = " & cyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stops the cycle of the selected node, if there is one; when that node has no cycle,
    ''' ToggleCyclicRefresh returns without contacting the mirror.
    ''' </summary>
    Private Sub StopCyclicRefresh()
        If m_SelectedNavigationNode Is Nothing Then Exit Sub
        Dim nodeKey As String = m_SelectedNavigationNode.Key
        ToggleCyclicRefresh(0, nodeKey, "", False)
    End Sub

    ''' <summary>
    ''' Windows Forms timer (it raises Tick) used as a one-shot delay; its handler stops it on the
    ''' first tick.
    ''' </summary>
    Private WithEvents m_ReStartCyclicRefreshTimer As New Timer
    ''' <summary>
    ''' Starts a one-second delay. After it, the tick handler restarts the cycle on the newly
    ''' selected node when KEEP_CYCLING is on, or releases the cyclic button otherwise.
    ''' </summary>
    Private Sub ReStartCyclicRefresh()
        m_ReStartCyclicRefreshTimer.Interval = 1000
        m_ReStartCyclicRefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Immediate cleanup when the mirror refused a stop request. For a cycle interrupted by a
    ''' change of directory with KEEP_CYCLING on, only the entry is removed and the button stays
    ''' pushed for the timer restart. Otherwise the button is released, edit protections are
    ''' dropped, the entry is removed, and parameter and node states get a final non-cyclic update.
    ''' Unknown ids are ignored.
    ''' </summary>
    Private Sub SetCyclicRefreshStopped(ByVal aCyclicRefreshId As String)
        '-- stop communication, if not done
        If m_CyclicRefreshIds.ContainsKey(aCyclicRefreshId) Then
            Dim info As CyclicRefreshInfo = CType(m_CyclicRefreshIds.Item(aCyclicRefreshId), CyclicRefreshInfo)
            If info.DirectoryChanged Then
                m_CyclicRefreshIds.Remove(aCyclicRefreshId)
                TraceMessage("Cyclic Refresh stopped immediately: / directory changed ; aCyclicRefreshId = " & aCyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)
                If m_KeepCycling Then
                    'ReStartCyclicRefresh() will be called later in Case of GUI_NA_SELECT_TREEVIEW
                    Exit Sub
                End If
            Else
                TraceMessage("Cyclic Refresh stopped immediately: / NO directory changed ; aCyclicRefreshId = " & aCyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)
            End If
            Me.ToolBar.Buttons.Item(ToolBarButtons.CyclicRefresh.ToString).Pushed = False
            ResetParametersProtectedByEdit()
            ' Hashtable.Remove ignores a missing key, so removing an id that was already removed
            ' above does no harm.
            m_CyclicRefreshIds.Remove(aCyclicRefreshId)
            Dim bCyclicUpdateOK As Boolean
            bCyclicUpdateOK = CyclicUpdateParameterAndNodeStates(False)
        End If
    End Sub

    ''' <summary>
    ''' Callback for each step of a cyclic refresh. Empty or unregistered ids return False without
    ''' any update. While the cycle continues, only the states are refreshed, with CyclicUpdate
    ''' True. On the final step the entry is removed and the states get a last update with
    ''' CyclicUpdate False.
    ''' </summary>
    Private Function SetCyclicRefreshDone(ByVal aCyclicRefreshContinued As Boolean _
                                        , ByVal aCyclicRefreshId As String) As Boolean
        If Not Me.IsValidCyclicRefreshId(aCyclicRefreshId) Then
            Return False

        End If

        '-- check if command is done due to cyclic refresh next call
        If Not aCyclicRefreshContinued Then
            If m_CyclicRefreshIds.ContainsKey(aCyclicRefreshId) Then
                Dim info As CyclicRefreshInfo = CType(m_CyclicRefreshIds.Item(aCyclicRefreshId), CyclicRefreshInfo)

                ' ToBeStopped means the GUI itself requested the stop. With KEEP_CYCLING on, the
                ' button stays pushed, so a restart after a change of directory keeps its pushed
                ' look.
                If info.ToBeStopped Then

                    If Not m_KeepCycling Then
                        'unpush toolbar-button, only if there is no restarting.
                        Me.ToolBar.Buttons.Item(ToolBarButtons.CyclicRefresh.ToString).Pushed = False
                        ResetParametersProtectedByEdit()
                    End If
                    m_CyclicRefreshIds.Remove(aCyclicRefreshId)

                    TraceMessage("Cyclic Refresh stopped by GUI; aCyclicRefreshId = " & aCyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)

                Else
                    'unpush toolbar-button which was not unpushed before.
                    Me.ToolBar.Buttons.Item(ToolBarButtons.CyclicRefresh.ToString).Pushed = False
                    ' The data model ended the cycle on its own, so the button the GUI never
                    ' released is released here.
                    ResetParametersProtectedByEdit()
                    m_CyclicRefreshIds.Remove(aCyclicRefreshId)
                    TraceMessage("Cyclic Refresh stopped by DataModel; aCyclicRefreshId = " & aCyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod(), Tracing.ITracer.RTSeverity.Hint)
                End If
            Else
                TraceMessage("Cyclic Refresh unknown CyclicRefreshId = " & aCyclicRefreshId & "; CyclicRefreshIds.Count = " & m_CyclicRefreshIds.Count.ToString, System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Warning)
            End If
        End If

        '-- update node and parameter states and values
        Dim bOK As Boolean
        bOK = CyclicUpdateParameterAndNodeStates(aCyclicRefreshContinued)
        Return bOK
    End Function
#End Region

#Region "More Parameter"
    ''' <summary>
    ''' Id of the pending parameter action from DoParameterAction, empty when none is pending;
    ''' ReadOrWriteOrActionIsActive treats a non-empty value as running communication.
    ''' </summary>
    Private m_ParameterActionId As String = String.Empty
    ''' <summary>
    ''' Parameter of the pending action; it is cleared together with m_ParameterActionId.
    ''' </summary>
    Private m_ParameterInAction As IGUIParameter
    ''' <summary>
    ''' Parameters edited during a cyclic refresh, each flagged ProtectedByEdit; no parameter is
    ''' added twice.
    ''' </summary>
    Private m_ParametersProtectedByEdit As New ArrayList
    ''' <summary>
    ''' Clears the edit protection of every collected parameter and empties the list. Called when a
    ''' cycle ends, when a read starts, when a write completes and on close.
    ''' </summary>
    Private Sub ResetParametersProtectedByEdit()
        Dim par As IGUIParameter
        For Each par In m_ParametersProtectedByEdit
            par.SetProtectedByEdit(False)
        Next
        m_ParametersProtectedByEdit.Clear()
    End Sub

    ''' <summary>
    ''' Releases only the given parameter, both its flag and its list entry; the parameter must not
    ''' be Nothing, because its ProtectedByEdit is read first.
    ''' </summary>
    Private Sub ResetParametersProtectedByEdit(ByVal aParameterInAction As IGUIParameter)
        If aParameterInAction.ProtectedByEdit Then
            aParameterInAction.SetProtectedByEdit(False)
        End If
        If m_ParametersProtectedByEdit.Contains(aParameterInAction) Then
            m_ParametersProtectedByEdit.Remove(aParameterInAction)
        End If
    End Sub

    ''' <summary>
    ''' Always False in this class, so both callers go on to ExecOnlineAutoAction.
    ''' </summary>
    Private Function CheckExitGUIControlsAfterCommFinished() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Communication counts as active while the read or the write toolbar button is pushed or a
    ''' parameter action id is pending; Or evaluates all three operands.
    ''' </summary>
    Private Function ReadOrWriteOrActionIsActive() As Boolean
        If Me.ToolBar.Buttons.Item(ToolBarButtons.ReadParameter.ToString).Pushed _
        Or (Me.ToolBar.Buttons.Item(ToolBarButtons.WriteParameter.ToString).Pushed) _
        Or (Not m_ParameterActionId = String.Empty) _
    Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Decides whether running communication may be cancelled for closing. In the remote case the
    ''' cancel request is sent without asking, and True is returned whatever its outcome. In the
    ''' local case the user confirms with OK; Cancel, or a cancel request the mirror refuses
    ''' (reported in a second message), returns False and keeps the GUI open.
    ''' </summary>
    Private Function IsCanceledActiveCommunication() As Boolean
        If m_GUIDataServer.IsRemote Then
            m_GUIMirror.CancelReadWriteParameter(InvokeId)
            Return True

        Else
            'The parameter,which message should be shown,was translated by GetLanguageText
            Dim res As DialogResult = m_GUIMirror.Environment.DisplayMessage(m_GUIDataServer.GetLanguageText("GuiMsgCancelCommAtClose"), Nothing, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2, Nothing, Nothing)
            If res = DialogResult.Cancel Then
                Return False
            End If

            If Not m_GUIMirror.CancelReadWriteParameter(InvokeId) Then
                m_GUIMirror.Environment.DisplayMessage(m_GUIDataServer.GetLanguageText("GuiMsgCancelCommAtCloseFailed"), Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
                Return False
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Closing steps, in order: cancel active communication if needed, then broadcast the
    ''' prepare-to-release event, using the final variant once AllowFinalPrepareToRelease was
    ''' called. Only if that reports Done are the cycle stopped, the edit protections dropped, and
    ''' the colleagues deregistered and disposed. Any failing step returns False and leaves the
    ''' control intact.
    ''' </summary>
    Private Function CloseGUIControls() As Boolean

        If ReadOrWriteOrActionIsActive() Then
            If Not IsCanceledActiveCommunication() Then
                Return False
            End If
        End If

        '-- validate active navigation tree node
        Dim bOK As Boolean
        '-- send event data
        Dim pre As Integer = IGUIEventId.SetGuiPrepareToRelease
        If m_AllowFinalPrepareToRelease Then
            pre = IGUIEventId.SetGuiFinalPrepareToRelease
        End If
        Dim eventData As New CGUIControlEventData(pre)
        bOK = (DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done)
        If Not bOK Then
            Return False
        End If

        '-- we should now stop parameter communication and cyclic refresh
        StopCyclicRefresh()
        ResetParametersProtectedByEdit()
        ' Disposal comes last, after the release event has been sent while the colleagues were
        ' still registered.
        DeregisterAndDispose()

        Return True
    End Function
#End Region

#Region "Trigger Inline Action"

    ''' <summary>
    ''' Set by the ONLINE_AUTO_ACTION configuration entry; None turns the auto action off.
    ''' </summary>
    Private m_OnlineAutoAction As OnlineAutoAction = OnlineAutoAction.None
    ''' <summary>
    ''' Progress of the auto action. ExecOnlineAutoAction acts only while this differs from
    ''' m_OnlineAutoAction and makes the two equal once nothing remains to do, so each action runs
    ''' once per control instance.
    ''' </summary>
    Private m_CompletedOnlineAutoAction As OnlineAutoAction = OnlineAutoAction.None
    ''' <summary>
    ''' Current user level from SetUserLevel; the read permission for auto upload and auto cycle is
    ''' checked against it.
    ''' </summary>
    Private m_UserLevel As Int32 = 0
    Private m_CurrentCommunicationState As CommunicationState = CommunicationState.Unknown
    ''' <summary>
    ''' Set by InitializationCompleted; the auto action waits for it.
    ''' </summary>
    Private m_bInitCompleted As Boolean = False
    ''' <summary>
    ''' Panel in the system control color that covers the whole control from construction until
    ''' InitializationCompleted hides it.
    ''' </summary>
    Private m_pnlOverlay As New Windows.Forms.Panel
    Private m_GUIDataServer As IGUIDataServer = Nothing
    Private m_GUIMirror As IGUIMirror = Nothing


    ''' <summary>
    ''' LoadOnce uploads once after going online, StartCycle starts a cyclic refresh, and
    ''' LoadOnceCycle does the upload and then starts the cycle.
    ''' </summary>
    Private Enum OnlineAutoAction
        None
        StartCycle
        LoadOnce
        LoadOnceCycle
    End Enum

    ''' <summary>
    ''' Starts a read of the selected node with its child nodes, as if the read button had been
    ''' clicked. It does so only when the node is readable at the current user level and the button
    ''' is visible and not already pushed. Returns True only when the read started, after pushing
    ''' the button.
    ''' </summary>
    Private Function TriggerUpload() As Boolean
        If Not m_SelectedNavigationNode Is Nothing Then
            If m_SelectedNavigationNode.IsReadable(m_UserLevel, NodeChildOption.Own) Then
                Dim ParaUpBut As CToolBarButton = Me.ToolBar.Buttons.Item(ToolBarButtons.ReadParameter.ToString)
                If Not ParaUpBut Is Nothing Then
                    If ParaUpBut.Visible AndAlso Not ParaUpBut.Pushed Then
                        Dim asp As String = ""
                        If ReadWriteGroupParameter(ParaUpBut, True, m_SelectedNavigationNode, asp, True) Then
                            ParaUpBut.Pushed = True
                            Return True
                        Else
                            TraceMessage("Couldn't trigger data upload.", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Warning)
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Starts a cyclic refresh of the selected node with the toolbar's interval, under the same
    ''' readability and button conditions as TriggerUpload, and pushes the cyclic button on success.
    ''' </summary>
    Private Function StartCycle() As Boolean
        If Not m_SelectedNavigationNode Is Nothing Then
            If m_SelectedNavigationNode.IsReadable(m_UserLevel, NodeChildOption.Own) Then
                Dim ParaCycButton As CToolBarButton = Me.ToolBar.Buttons.Item(ToolBarButtons.CyclicRefresh.ToString)
                If Not ParaCycButton Is Nothing Then
                    If ParaCycButton.Visible AndAlso Not ParaCycButton.Pushed Then
                        Dim asp As String = ""
                        If ToggleCyclicRefresh(Me.ToolBar.GetCyclicRefreshInterval, m_SelectedNavigationNode.Key, asp, False) Then
                            ParaCycButton.Pushed = True
                            Return True
                        Else
                            TraceMessage("Couldn't trigger cyclic update.", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Warning)
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs the configured online auto action once all conditions hold: online, an action
    ''' configured and not yet completed, initialization completed, communication Active, GUI
    ''' unlocked, and no read, write or parameter action running. It is called again from each place
    ''' where one of these conditions may have just become true.
    ''' </summary>
    Private Sub ExecOnlineAutoAction()

        If Me.IsOnline AndAlso (m_OnlineAutoAction <> OnlineAutoAction.None) _
           AndAlso (m_OnlineAutoAction <> m_CompletedOnlineAutoAction) _
           AndAlso m_bInitCompleted _
           AndAlso (m_CurrentCommunicationState = CommunicationState.Active) _
           AndAlso (m_nLocked = 0) _
           AndAlso (Not ReadOrWriteOrActionIsActive()) _
        Then
            Select Case m_OnlineAutoAction
                ' Two-step sequence. On the first call, completion is set to LoadOnce and an
                ' upload starts; if it cannot start, completion jumps to the configured action and
                ' nothing more happens. When the upload finishes, SetReadWriteActionDone calls
                ' again. For LoadOnce, completion now equals the configuration and the check above
                ' stops. For LoadOnceCycle, completion is still LoadOnce, so it becomes
                ' LoadOnceCycle and the cycle starts.
                Case OnlineAutoAction.LoadOnce, OnlineAutoAction.LoadOnceCycle
                    If m_CompletedOnlineAutoAction = OnlineAutoAction.LoadOnce Then
                        m_CompletedOnlineAutoAction = m_OnlineAutoAction
                        StartCycle()
                    Else
                        m_CompletedOnlineAutoAction = OnlineAutoAction.LoadOnce
                        If Not TriggerUpload() Then
                            m_CompletedOnlineAutoAction = m_OnlineAutoAction
                        End If
                    End If

                Case OnlineAutoAction.StartCycle
                    ' Marked completed before starting, so a StartCycle that fails is not retried.
                    m_CompletedOnlineAutoAction = m_OnlineAutoAction
                    StartCycle()
            End Select
        End If

    End Sub

#End Region

#Region "Implements IGUIControl"

    ''' <summary>
    ''' Raised after a navigation selection has been processed, with the index of the selected tree
    ''' node.
    ''' </summary>
    Private Event NavigationAreaAfterSelected(ByVal aSelectedTreeNodeIndex As Integer)

    ''' <summary>
    ''' Mediator entry point for events from the areas. The result starts as Done; cases that can
    ''' fail either return Failed directly or set eventResult. Event ids not listed fall through and
    ''' report Done.
    ''' </summary>
    Public Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult

        '--- check if update was successfull (default is yes)
        Dim eventResult As CGUIEventData.eResult = CGUIEventData.eResult.Done

        Select Case aEventData.EventId

            ' The order is essential: the running cycle is marked DirectoryChanged and stopped
            ' while m_SelectedNavigationNode still refers to the old node. Then
            ' AfterGUISelectedNode switches to the new node, and only after that is the one-second
            ' restart timer started for it.
            Case INavigationAreaEventId.SelectTreeView
                '=================================================================
                '-- update all depending GUI elements
                '=================================================================

                '-- cast to special event data 
                Dim eventData As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)

                'stop cyclic refresh in case of previously selected directory
                Dim bCyclicRefresh As Boolean = Me.ToolBar.Buttons.Item(ToolBarButtons.CyclicRefresh.ToString).Pushed
                If bCyclicRefresh Then
                    ' m_SelectedNavigationNode must be set whenever the cyclic button is pushed,
                    ' because its key is read here.
                    Dim cyclicRefreshId As String = GetCyclicRefreshIdOfDir(m_SelectedNavigationNode.Key)
                    If m_CyclicRefreshIds.ContainsKey(cyclicRefreshId) Then
                        Dim info As CyclicRefreshInfo = CType(m_CyclicRefreshIds.Item(cyclicRefreshId), CyclicRefreshInfo)
                        ' Written back because the structure was read as a copy;
                        ' SetCyclicRefreshStopped reads this flag to decide about the restart.
                        info.DirectoryChanged = True
                        m_CyclicRefreshIds.Item(cyclicRefreshId) = info
                    End If
                    StopCyclicRefresh()
                End If

                '-- update application area
                If Not AfterGUISelectedNode(eventData.SelectedNodeKey) Then
                    '-- error in processing event
                    Return CGUIEventData.eResult.Failed
                End If
                ' the event will fire only, if the link is checked in the module
                RaiseEvent NavigationAreaAfterSelected(eventData.SelectedNodeIndex)

                ' The restart timer is started whenever a cycle was running, even without
                ' KEEP_CYCLING; in that case the tick handler only releases the button.
                If bCyclicRefresh Then
                    ReStartCyclicRefresh()
                End If

                '-- update all nodes (regarding changes after selection)
                If Not UpdateNodeStates(m_DataSetRootNode) Then
                    '-- error in processing event
                    Return CGUIEventData.eResult.Failed
                End If

            ' A hidden navigation area also hides the splitter.
            Case INavigationAreaEventId.ShowNavigationArea
                '=================================================================
                '-- update all depending GUI elements
                '=================================================================
                Dim eventData As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)
                If eventData.Hidden Then
                    Splitter1.Visible = False
                Else
                    Splitter1.Visible = True
                End If

            Case IActionAreaEventId.ActionUpdateGui
                '=================================================================
                '-- update all depending GUI elements
                '=================================================================

                '-- cast to special event data 
                Dim eventData As CActionAreaEventData = CType(aEventData, CActionAreaEventData)

                '-- update application area
                ActionUpdateGUI(eventData.Button)

            ' The overridable CreateExternalControl builds the control, and its result is stored
            ' back into the event data for the sender.
            Case IGUIEventId.ActionUpdateExternControl
                '=================================================================
                '-- update all depending GUI elements
                '=================================================================
                '-- cast to special event data
                Dim eventData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                '-- create new control
                eventData.IGUIDataControl = CreateExternalControl(eventData.IExternalControl)

            ' Toolbar buttons and their menu items act on the selected node; without a selection
            ' the click fails.
            Case IToolBarEventId.ButtonClicked, IToolBarEventId.MenuItemClicked
                '-- if no data set is selected
                If m_SelectedNavigationNode Is Nothing Then
                    Return CGUIEventData.eResult.Failed
                End If
                Dim NodeOfDataSetKey As String = m_SelectedNavigationNode.Key ' Group (Directory) ID
                Dim Aspect As String = "" ' process data, later coul be extended by parameter, constants ...
                Dim tbrEventData As CToolBarEventData
                tbrEventData = CType(aEventData, CToolBarEventData)
                Dim tlbButton As CToolBarButton
                tlbButton = tbrEventData.Button
                Dim clickedMenuItem As MenuItem
                clickedMenuItem = tbrEventData.MenuItem
                Dim WithChilds As Boolean = False

                ' Menu item index 1 requests the operation with child nodes; index 0 or a plain
                ' button click does not.
                If Not clickedMenuItem Is Nothing Then
                    If clickedMenuItem.Index = 1 Then
                        WithChilds = True
                    End If
                End If
                Select Case tlbButton.Key
                    ' The button's pushed state has already toggled: pushed starts a cycle with
                    ' the toolbar interval, released passes 0, which stops it. The result stays
                    ' Failed unless ToggleCyclicRefresh succeeds.
                    Case ToolBarButtons.CyclicRefresh.ToString
                        eventResult = CGUIEventData.eResult.Failed
                        ValidateGUIControl()
                        Dim nInterval As Integer = 0
                        If tlbButton.Pushed Then
                            nInterval = Me.ToolBar.GetCyclicRefreshInterval
                        End If
                        If ToggleCyclicRefresh(nInterval, NodeOfDataSetKey, Aspect, False) Then
                            eventResult = CGUIEventData.eResult.Done
                        End If

                    Case ToolBarButtons.PrintParameter.ToString
                        ValidateGUIControl()
                        ' Prints the selected group, with its children when the second menu item
                        ' was used.
                        If Not m_GUIMirror.PrintGroupParameter(FunctionCall, NodeOfDataSetKey, WithChilds) Then
                            eventResult = CGUIEventData.eResult.Failed
                        End If

                    Case ToolBarButtons.ChangeLanguage.ToString
                        ValidateGUIControl()
                        ' The menu item index picks the entry at the same position in the mirror's
                        ' LanguageIds; this case always reports Failed.
                        m_GUIMirror.SetCurrentLanguageId(m_GUIMirror.LanguageIds(clickedMenuItem.Index))
                        eventResult = CGUIEventData.eResult.Failed

                    Case ToolBarButtons.ShowNavigationArea.ToString
                        If tlbButton.Pushed Then
                            Splitter1.Visible = False
                        Else
                            Splitter1.Visible = True
                        End If
                    ' Only the identification border panel is toggled here.
                    Case ToolBarButtons.ShowIdentArea.ToString
                        If tlbButton.Pushed Then
                            pnlIdentBottomBorder.Visible = False
                        Else
                            pnlIdentBottomBorder.Visible = True
                        End If

                End Select

            ' A parameter action the mirror refuses is reported as Failed.
            Case IApplAreaEventId.DoParameterAction
                '--- start parameter write action 
                Dim eventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                If Not DoParameterAction(eventData.Parameter) Then
                    Return CGUIEventData.eResult.Failed
                End If

            ' The parameter's own pre-edit check, given the invoke id, decides whether editing may
            ' begin.
            Case IApplAreaEventId.BeforeEditParameter
                Dim eventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                '--- validate active parameter
                If Not eventData.Parameter.DoPreEdit(InvokeId) Then
                    Return CGUIEventData.eResult.Failed
                End If

            Case IApplAreaEventId.BeforeEditNode
                Dim eventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                '--- validate active node
                If Not eventData.Node.DoPreEdit(InvokeId) Then
                    Return CGUIEventData.eResult.Failed
                End If

            Case IApplAreaEventId.AfterEditNode
                Dim eventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                '--- validate active node
                If Not eventData.Node.DoPostEdit(InvokeId) Then
                    Return CGUIEventData.eResult.Failed
                End If

            ' While any cycle is registered, the edited parameter is flagged ProtectedByEdit and
            ' collected once, so ResetParametersProtectedByEdit can release it when the cycle ends
            ' or a read starts. The edit is then passed to the mirror; a refusal reports Failed,
            ' but the protection stays.
            Case IApplAreaEventId.EditParameter
                Dim eventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                'set ProtectedByEdit for the changed parameter and collect it in m_ParametersProtectedByEdit
                'during cyclic refresh
                If m_CyclicRefreshIds.Count > 0 Then
                    eventData.Parameter.SetProtectedByEdit(True)
                    If Not m_ParametersProtectedByEdit.Contains(eventData.Parameter) Then
                        m_ParametersProtectedByEdit.Add(eventData.Parameter)
                    End If
                End If
                If Not m_GUIMirror.EditParameter(InvokeId, eventData.Parameter, eventData.NewValue) Then
                    Return CGUIEventData.eResult.Failed
                End If

            Case IGUIEventId.TraceException
                Dim eventData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                TraceException(eventData.Exception, eventData.Method)

            Case IGUIEventId.TraceMessage
                Dim eventData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                TraceMessage(eventData.Message, eventData.Method, eventData.Severity)

            ' Maps the communication request to direction, scope and node. The All variants switch
            ' to the data-set root with children, NodeChilds keeps the given node with children,
            ' and NodeOnly keeps the node alone. A request not listed is treated as a write of the
            ' given node without children.
            Case IToolBarEventId.ReadWriteGroupParameter
                'give init value for return value
                eventResult = CGUIEventData.eResult.Failed

                'read out package
                Dim eventData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
                Dim commRequest As GuiCommunicationRequest = eventData.GuiCommunicationRequest
                Dim guiNode As IGUINavigationNode = eventData.IGUINavigationNode
                Dim WithChilds As Boolean = False
                Dim bIsReadRequest As Boolean = False
                Dim tlbButton As CToolBarButton
                Select Case commRequest
                    Case GuiCommunicationRequest.ReadAll
                        bIsReadRequest = True
                        WithChilds = True
                        guiNode = m_DataSetRootNode
                    Case GuiCommunicationRequest.ReadNodeChilds
                        bIsReadRequest = True
                        WithChilds = True
                    Case GuiCommunicationRequest.ReadNodeOnly
                        bIsReadRequest = True
                    Case GuiCommunicationRequest.WriteAll
                        bIsReadRequest = False
                        WithChilds = True
                        guiNode = m_DataSetRootNode
                    Case GuiCommunicationRequest.WriteNodeChilds
                        bIsReadRequest = False
                        WithChilds = True
                    Case GuiCommunicationRequest.WriteNodeOnly
                        bIsReadRequest = False
                End Select
                If bIsReadRequest Then
                    tlbButton = Me.ToolBar.Buttons.Item(ToolBarButtons.ReadParameter.ToString)
                Else
                    tlbButton = Me.ToolBar.Buttons.Item(ToolBarButtons.WriteParameter.ToString)
                End If
                Dim astrAspect As String = ""
                ' All controls are validated before the transfer starts.
                ValidateGUIControl()
                If ReadWriteGroupParameter(tlbButton, bIsReadRequest, guiNode _
                , astrAspect, WithChilds) Then
                    eventResult = CGUIEventData.eResult.Done
                    If Not tlbButton Is Nothing Then
                        ' ReadOrWriteOrActionIsActive and SetCommunication later read the pushed
                        ' button as a running transfer; it is pushed only after the mirror has
                        ' accepted the request.
                        tlbButton.Pushed = True
                    End If
                End If

        End Select

        Return eventResult
    End Function


    ''' <summary>
    ''' Must be the first call after construction. It stores the data server and mirror and fails at
    ''' once without a mirror. Configuration is applied before the areas receive data, the user
    ''' level is set before anything checks readability, and both roots are fetched before
    ''' SetNavigationData. The last step selects the navigation root, and its failure makes the
    ''' whole initialization fail.
    ''' </summary>
    Public Function InitGUIControl(ByVal aGUIDataServer As IGUIDataServer) As Boolean Implements IGUIControl.InitGUIControl

        TraceMessage("", System.Reflection.MethodBase.GetCurrentMethod)

        m_GUIDataServer = aGUIDataServer

        m_GUIMirror = aGUIDataServer.Mirror
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        '--- get configuration information
        SetGUIConfiguration(m_GUIDataServer)
        SetMainConfiguration(m_GUIDataServer)

        '--- get User Level
        SetUserLevel(m_GUIMirror.UserLevel)

        '--- initialize area data
        SetIdentificationData(m_GUIDataServer)
        SetToolbarData(m_GUIDataServer)
        ' Nothing as function id asks the mirror for the data-set root; FunctionId asks for the
        ' root shown in the navigation area.
        m_DataSetRootNode = m_GUIMirror.GetRootGroupOfFunction(Nothing)
        m_NavigationRootNode = m_GUIMirror.GetRootGroupOfFunction(FunctionId)
        SetNavigationData(m_GUIDataServer, m_NavigationRootNode)
        SetApplicationData(m_GUIDataServer)
        SetActionAreaData(m_GUIDataServer)
        SetStatusBarData(m_GUIDataServer)
        If Not SelectNode(m_NavigationRootNode) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False and keeps the GUI alive when closing was refused, tracing whether the case is
    ''' local or remote. Otherwise the overridable TerminateGUI runs after the areas have been
    ''' disposed.
    ''' </summary>
    Public Function ExitGUIControl() As Boolean Implements IGUIControl.ExitGUIControl
        '-- try to close
        Dim bCanClose As Boolean
        bCanClose = CloseGUIControls()
        ' If the exit procedure was canceled, do nothing. Extended GUI can give a reason.
        If Not bCanClose Then
            If Not m_GUIDataServer.IsRemote Then
                'we are in the local situatuion. Thus we stay online and we can not
                'exit the GUI-Ptoces. The Hast Device should be reactevated.
                TraceMessage("GUI will not be closed", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Information)
            Else
                'We sit remotely. There will be some delay before the GUI shov disapear 
                'and its functions are not enabled any longer.
                'Thus the user is only informed by some message (whith to be displayed until timer runs out).
                TraceMessage("GUI will not be closed yet, but with delay", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Information)
            End If
            Return False
        End If

        '-- terminate GUI control
        TraceMessage("GUI will be closed; call TerminateGUI", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Information)
        TerminateGUI()

        '-- gui inactive ?
        Return True
    End Function

    ''' <summary>
    ''' Does nothing before InitGUIControl has set the mirror, and returns True whatever the
    ''' individual updates report.
    ''' </summary>
    Public Function SetGUILanguage(ByVal LanguageId As Integer) As Boolean Implements IGUIControl.SetGUILanguage
        If Not m_GUIMirror Is Nothing Then
            SetIdentificationLanguage(m_GUIDataServer)
            SetStatusBarLanguage(m_GUIDataServer)
            SetCommonLanguage(m_GUIDataServer, LanguageId)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Broadcasts a request to validate every control; it is called before toolbar-driven cyclic,
    ''' print, language and read/write actions.
    ''' </summary>
    Public Sub ValidateGUIControl() Implements IGUIControl.ValidateGUIControl
        Dim eventData As New CGUIControlEventData(IGUIEventId.DoValidateAllControlsOfGui)
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
    End Sub

#Region "Apply And Update"
    ''' <summary>
    ''' The result of the exchange is not checked.
    ''' </summary>
    Public Sub DoApplyToDataSource() Implements IGUIControl.DoApplyToDataSource

        ' Common GUI Code to update value from GUI to instance data set
        Dim eventData As New CGUIControlEventData(IGUIEventId.ApplyToDataSource)
        DataExchange(eventData, Nothing)
    End Sub

    ''' <summary>
    ''' With bUpdateState, the overridable UpdateGUIStates runs first. Afterwards all controls are
    ''' updated and node states are refreshed from the data-set root.
    ''' </summary>
    Public Sub UpdateGUIControl(ByVal bUpdateState As Boolean) Implements IGUIControl.UpdateGUIControl

        If bUpdateState Then
            'full exchange with explicit and silently state adaptation
            UpdateGUIStates()
        End If

        Dim eventData As New CGUIControlEventData(IGUIEventId.DoUpdateAllControlsOfGui)
        If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
        Else
        End If
        'now the states are set wrong, because the navigation areas communicationstate is not refreshed
        UpdateNodeStates(m_DataSetRootNode)
    End Sub
#End Region

    ''' <summary>
    ''' Nested disable: only the step from 0 to 1 sends DoGuiDisable, and the counter rises there
    ''' only if that exchange reports Done; deeper calls just count. Example: two calls give 2, and
    ''' two GuiEnable calls are needed before DoGuiEnable is sent. Returns whether the GUI is
    ''' disabled afterwards.
    ''' </summary>
    Public Function GuiDisable() As Boolean Implements IGUIControl.GuiDisable
        If m_nDisable = 0 Then
            Dim eventData As New CGUIControlEventData(IGUIEventId.DoGuiDisable)
            '-- disable gui message
            If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
                m_nDisable += 1
            End If
        Else
            m_nDisable += 1
        End If
        Return m_nDisable > 0
    End Function

    ''' <summary>
    ''' Counterpart of GuiDisable: DoGuiEnable is sent only when the counter is 1, and the counter
    ''' drops whatever the exchange result. Extra calls at 0 change nothing. Returns True when the
    ''' GUI is fully enabled.
    ''' </summary>
    Public Function GuiEnable() As Boolean Implements IGUIControl.GuiEnable
        If m_nDisable > 0 Then
            If m_nDisable = 1 Then
                Dim eventData As New CGUIControlEventData(IGUIEventId.DoGuiEnable)
                '-- enable gui message (not ready by now)
                If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
                End If
            End If
            m_nDisable -= 1
        End If
        Return m_nDisable = 0
    End Function

    ''' <summary>
    ''' Locks only from the unlocked state. On Done the counter becomes 1 and all controls are
    ''' refreshed with state adaptation. A second call while locked sends nothing and keeps the
    ''' counter at 1.
    ''' </summary>
    Public Function GuiLock() As Boolean Implements IGUIControl.GuiLock
        If m_nLocked = 0 Then
            Dim eventData As New CGUIControlEventData(IGUIEventId.DoGuiLock)
            If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
                m_nLocked += 1
                '-- set all controls in the gui with their state

                UpdateGUIControl(True)
            End If
        End If
        Return m_nLocked > 0
    End Function

    ''' <summary>
    ''' DoGuiUnLock and the refresh happen at counter 1, and the counter drops even if the exchange
    ''' fails. Reaching 0 retries the online auto action, which waits for an unlocked GUI.
    ''' </summary>
    Public Function GuiUnLock() As Boolean Implements IGUIControl.GuiUnLock
        If m_nLocked > 0 Then
            If m_nLocked = 1 Then
                Dim eventData As New CGUIControlEventData(IGUIEventId.DoGuiUnLock)
                If DataExchange(eventData, Nothing) = CGUIEventData.eResult.Done Then
                    '-- set all controls in the gui with their state
                    UpdateGUIControl(True)
                End If
            End If
            m_nLocked -= 1
            If m_nLocked = 0 Then
                ExecOnlineAutoAction()
            End If
        End If
        Return m_nLocked = 0
    End Function

    ''' <summary>
    ''' Like the other public state setters below, this returns False before InitGUIControl has set
    ''' the mirror and otherwise delegates to the private setter.
    ''' </summary>
    Public Function SetGUICommunication(ByVal aSetCommunication As Boolean) As Boolean Implements IGUIControl.SetGUICommunication
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If
        Return SetCommunication(aSetCommunication)
    End Function

    Public Function SetGUIConnenctionState(ByVal aConnectionState As ConnectionStates) As Boolean Implements IGUIControl.SetGUIConnenctionState
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetConnectionState(aConnectionState)
    End Function

    Public Function SetGUICommunicationInProgressState(ByVal aCommunicationInProgressState As CommunicationInProgressStates) As Boolean Implements IGUIControl.SetGUICommunicationInProgressState
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetCommunicationInProgressState(aCommunicationInProgressState)
    End Function

    Public Function SetGUIDataSourceState(ByVal aDataSourceState As DataSourceStates) As Boolean Implements IGUIControl.SetGUIDataSourceState
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetDataSourceState(aDataSourceState)
    End Function

    Public Function SetGUIInstanceDataSetState(ByVal aInstanceDataSetState As InstanceDataSetStates) As Boolean Implements IGUIControl.SetGUIInstanceDataSetState
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetInstanceDataSetState(aInstanceDataSetState)
    End Function

    Public Function SetGUIDeviceDiagnosisState(ByVal aDeviceDiagnosisState As DeviceDiagnosisStates) As Boolean Implements IGUIControl.SetGUIDeviceDiagnosisState
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetDeviceDiagnosisState(aDeviceDiagnosisState)
    End Function

    ''' <summary>
    ''' And evaluates both setters, so the role is broadcast even when setting the level fails; the
    ''' result is True only if both succeed.
    ''' </summary>
    Public Function SetGUIUserLevel(ByVal aFDTUserRole As UserRoleStates, ByVal aUserLevel As Int32) As Boolean Implements IGUIControl.SetGUIUserLevel
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetUserLevel(aUserLevel) And SetFDTUserRole(aFDTUserRole)

    End Function

    Public Function SetGUIProcessProgress(ByVal aCommInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean) As Boolean Implements IGUIControl.SetGUIProcessProgress
        '-- check if action is active
        If m_GUIMirror Is Nothing Then
            Return False
        End If

        Return SetProcessProgress(aCommInvokeId, aPercent, aIsCyclic)
    End Function

    ''' <summary>
    ''' Mirror callbacks that end a group read or write both go through SetReadWriteActionDone.
    ''' </summary>
    Public Function SetGUIDoneReadNodeParameter(ByVal astrCommRequestedByGuiId As String) As Boolean Implements IGUIControl.SetGUIDoneReadNodeParameter
        Return SetReadWriteActionDone(True, astrCommRequestedByGuiId)
    End Function

    Public Function SetGUIDoneWriteNodeParameter(ByVal astrCommRequestedByGuiId As String) As Boolean Implements IGUIControl.SetGUIDoneWriteNodeParameter
        Return SetReadWriteActionDone(False, astrCommRequestedByGuiId)
    End Function

    ''' <summary>
    ''' Ends a single parameter action only when the id matches the pending one.
    ''' </summary>
    Public Function SetGUIDoneWriteParameter(ByVal astrParameterActionId As String) As Boolean Implements IGUIControl.SetGUIDoneWriteParameter
        Return SetParameterActionDone(astrParameterActionId)
    End Function

    Public Function SetGUIDoWriteParameter() As Boolean Implements IGUIControl.SetGUIDoWriteParameter
        Return SetDoParameterAction()
    End Function

    ''' <summary>
    ''' The result of SetCyclicRefreshDone is discarded.
    ''' </summary>
    Public Sub GuiCyclicRefresh(ByVal aCyclicRefreshContinued As Boolean, ByVal aCyclicRefreshId As String) Implements IGUIControl.GuiCyclicRefresh
        SetCyclicRefreshDone(aCyclicRefreshContinued, aCyclicRefreshId)
    End Sub

    ''' <summary>
    ''' Chooses between SetGuiPrepareToRelease and SetGuiFinalPrepareToRelease in CloseGUIControls;
    ''' once set, it stays set.
    ''' </summary>
    Private m_AllowFinalPrepareToRelease As Boolean
    Public Sub AllowFinalPrepareToRelease() Implements IGUIControl.AllowFinalPrepareToRelease
        m_AllowFinalPrepareToRelease = True
    End Sub

    ''' <summary>
    ''' Empty ids are rejected before the lookup. Otherwise an id is valid only while it is
    ''' registered in m_CyclicRefreshIds, so it becomes invalid once its cycle has been removed.
    ''' </summary>
    Public Function IsValidCyclicRefreshId(ByVal aCyclicRefreshId As String) As Boolean Implements IGUIControl.IsValidCyclicRefreshId
        If aCyclicRefreshId = "" Then
            Return False
        End If

        Dim bOK As Boolean = m_CyclicRefreshIds.ContainsKey(aCyclicRefreshId)

        Return bOK
    End Function

    ''' <summary>
    ''' Writes one trace line: the declaring assembly's title, a space, the method name, a colon and
    ''' the message, e.g. "Title ToggleCyclicRefresh:Cyclic Refresh started; …". The title is empty
    ''' when the method has no declaring type.
    ''' </summary>
    Public Overridable Sub TraceMessage(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, Optional ByVal aSeverity As Tracing.ITracer.RTSeverity = Tracing.ITracer.RTSeverity.Information) Implements IGUIControl.TraceMessage

        Dim aType As Type = aMethod.DeclaringType

        Dim gui As String = ""
        If Not aType Is Nothing Then
            gui = GetAssemblyTitle(aType.Assembly)
        End If

        Trace.WriteLine(gui & " " & aMethod.Name & ":" & aMessage)

    End Sub

    ''' <summary>
    ''' Uses the same prefix as TraceMessage, followed by the full exception text from ToString,
    ''' including the stack trace.
    ''' </summary>
    Public Overridable Sub TraceException(ByVal aEx As Exception, ByVal aMethod As System.Reflection.MethodBase) Implements IGUIControl.TraceException
        Dim aType As Type = aMethod.DeclaringType

        Dim gui As String = ""
        If Not aType Is Nothing Then
            gui = GetAssemblyTitle(aType.Assembly)
        End If

        Trace.WriteLine(gui & " " & aEx.ToString)

    End Sub

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' The overridable hooks below do nothing or return defaults in this class; a derived GUI
    ''' supplies their behavior.
    ''' </summary>
    Protected Overridable Sub GuiUpdateAll(ByVal aDoGlobalValidate As Boolean)
    End Sub

    Protected Overridable Sub UpdateGUIStates()
    End Sub

    Protected Overridable Sub TerminateGUI()
    End Sub

    Protected Overridable Sub ActionUpdateGUI(ByVal aActionAreaButton As MIDETRA.DTM.GUI.Interface.ActionAreaButton)
    End Sub

    Protected Overridable Function CreateExternalControl(ByVal aIExternalControl As Remoting.IGUIExternalControl) As IGUIDataControl
        Return Nothing
    End Function

    ''' <summary>
    ''' The default False keeps the control offline: ExecOnlineAutoAction then never acts, and the
    ''' areas receive False as their online flag.
    ''' </summary>
    Protected Overridable ReadOnly Property IsOnline() As Boolean Implements IGUIControl.IsOnline
        Get
            Return False
        End Get
    End Property
    Protected Overridable ReadOnly Property FunctionCall() As String Implements IGUIControl.FunctionCall ' call parameters from command line, for help.
        Get
            Return String.Empty
        End Get
    End Property
    Protected Overridable ReadOnly Property FunctionId() As String Implements IGUIControl.FunctionId ' Same ID exists also in the FDT dll context
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Identifies this GUI instance in mirror requests, cancel calls and parameter action ids;
    ''' empty by default.
    ''' </summary>
    Protected Overridable ReadOnly Property InvokeId() As String Implements IGUIControl.InvokeId ' Instance of the GUI.
        Get
            Return String.Empty
        End Get
    End Property

    Protected Overridable Property CloseRequestedByActionArea() As Boolean Implements IGUIControl.CloseRequestedByActionArea
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Undefined until InitGUIControl has fetched the navigation root, and again after
    ''' DeregisterAndDispose has cleared it.
    ''' </summary>
    Protected Overridable ReadOnly Property GetGUIDataSetState() As ParameterState Implements IGUIControl.GetGUIDataSetState
        Get
            If m_NavigationRootNode Is Nothing Then
                Return ParameterState.Undefined
            End If
            Return m_NavigationRootNode.State
        End Get
    End Property


#End Region

#Region "All GUI accessible areas"
    ''' <summary>Returns the identifocation area</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property IdentificationArea() As CIdentArea
        Get
            ' The initializers and DisposeAreas reach every area through accessors like this one,
            ' which return the designer fields; each may be Nothing.
            Return Me.CIdentArea1
        End Get
    End Property

    ''' <summary>Returns the menu bar</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property MenuBar() As CMenuBar
        Get
            Return Me.CMenuBar1
        End Get
    End Property

    ''' <summary>Returns the tool bar</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ToolBar() As CToolBar
        Get
            Return Me.CToolBar1
        End Get
    End Property

    ''' <summary>Returns the navigation area</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property NavigationArea() As CNavigationArea
        Get
            Return Me.CNavigationArea1
        End Get
    End Property

    ''' <summary>Returns the application area</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ApplicationArea() As CApplicationArea
        Get
            Return Me.CApplicationArea1
        End Get
    End Property

    ''' <summary>Returns the action area</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ActionArea() As CActionArea
        Get
            Return Me.CActionArea1
        End Get
    End Property

    ''' <summary>Returns the status bar</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property StatusBar() As CStatusBar
        Get
            Return Me.CStatusBar1
        End Get
    End Property

    ''' <summary>Returns the splitter</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Splitter() As Splitter
        Get
            Return Me.Splitter1
        End Get
    End Property
    ''' <summary>Returns the panel containing all middle areas and the splitter</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property PanelMiddle() As System.Windows.Forms.Panel
        Get
            Return Me.pnlMiddle
        End Get
    End Property
    ''' <summary>Returns a panel holding the Upper BorderLine of Actionarea</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ActionAreaTopBorder() As System.Windows.Forms.Panel
        Get
            Return Me.pnlActionTopBorder

        End Get
    End Property
    ''' <summary>Returns a panel holding the lower BorderLine of Identificationarea</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property IdentificationAreaBottomBorder() As System.Windows.Forms.Panel
        Get
            Return Me.pnlIdentBottomBorder
        End Get
    End Property
    ''' <summary>Returns the middle area panel</summary>
    Public ReadOnly Property MiddleAreasPanel() As System.Windows.Forms.Panel
        Get
            ' The same panel as PanelMiddle; DisposeAreas reaches it through this accessor.
            Return Me.pnlMiddle
        End Get
    End Property

    ''' <summary>Returns a whole mainPanel holding all areas of the control: ident area; menu bar, tool bar, navigation area,
    ''' ActionAreaTopBorder, action area,status bar, IdentifationAreaLowerBorder and middle area"</summary>
    Public ReadOnly Property GuiControlPanel() As System.Windows.Forms.Panel
        Get
            Return Me.pnlGUIControl
        End Get
    End Property

#End Region

#Region "Overriden UserControl.Properties which are defined as Browsable(false)"
    ''' <summary>
    ''' Overridden only to hide the property from the property grid; the value stays in the base
    ''' class. Setting BackColor still raises BackColorChanged, which recolors the borders.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            MyBase.BackgroundImage = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property ContextMenu() As System.Windows.Forms.ContextMenu
        Get
            Return MyBase.ContextMenu
        End Get
        Set(ByVal Value As System.Windows.Forms.ContextMenu)
            MyBase.ContextMenu = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows rather than Overrides, so the hiding attribute applies only when the property is
    ''' accessed through this type.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Shadows Property ImeMode() As System.Windows.Forms.ImeMode
        Get
            Return MyBase.ImeMode
        End Get
        Set(ByVal Value As System.Windows.Forms.ImeMode)
            MyBase.ImeMode = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Shadows Property Tag() As Object
        Get
            Return MyBase.Tag
        End Get
        Set(ByVal Value As Object)
            MyBase.Tag = Value
        End Set
    End Property

#End Region

#Region " EventHandler "

    ''' <summary>
    ''' Traces the disposal with an empty message under the handler's name.
    ''' </summary>
    Private Sub CGUIControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        '-- trace disposing
        TraceMessage("", System.Reflection.MethodBase.GetCurrentMethod, Tracing.ITracer.RTSeverity.Hint)
    End Sub


    ''' <summary>
    ''' Borders and splitter always take the control's back color, including a color set by the
    ''' BACKCOLOR configuration entry.
    ''' </summary>
    Private Sub CGUIControl_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
        '-- set backcolor of borders 
        Me.pnlActionTopBorder.BackColor = Me.BackColor
        Me.pnlIdentBottomBorder.BackColor = Me.BackColor
        Me.Splitter1.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' Stopped first, so it fires once. With KEEP_CYCLING, the cycle restarts on the node selected
    ''' in the meantime, using the current toolbar interval; otherwise the still-pushed cyclic
    ''' button is released. The selected node must not be Nothing when the cycle restarts.
    ''' </summary>
    Private Sub m_ReStartCyclicRefreshTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ReStartCyclicRefreshTimer.Tick
        m_ReStartCyclicRefreshTimer.Stop()
        If m_KeepCycling Then
            Dim nInterval As Integer = Me.ToolBar.GetCyclicRefreshInterval
            ToggleCyclicRefresh(nInterval, m_SelectedNavigationNode.Key, "", False)
        Else
            Me.ToolBar.Buttons.Item([Enum].GetName(GetType(ToolBarButtons), ToolBarButtons.CyclicRefresh)).Pushed = False
        End If
    End Sub


    ''' <summary>
    ''' Keeps the overlay covering the full control while it is visible, including after resizes.
    ''' </summary>
    Private Sub CGUIControl_Layout(ByVal sender As Object, ByVal e As Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        If m_pnlOverlay.Visible Then
            m_pnlOverlay.SetBounds(0, 0, Me.Width, Me.Height)
        End If
    End Sub


    ''' <summary>
    ''' The status bar's layout is suspended during the base layout and resumed with an immediate
    ''' layout, so it is laid out once, at the final size.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        If Not Me.StatusBar Is Nothing Then
            Me.StatusBar.SuspendLayout()
        End If
        MyBase.OnLayout(levent)
        If Not Me.StatusBar Is Nothing Then
            Me.StatusBar.ResumeLayout(True)
        End If
    End Sub
    ''' <summary>
    ''' Meant to be called once the derived GUI has finished its setup: it allows the auto action,
    ''' tries it at once and hides the overlay.
    ''' </summary>
    Protected Overridable Sub InitializationCompleted()
        m_bInitCompleted = True
        ExecOnlineAutoAction()
        m_pnlOverlay.Visible = False
    End Sub

#End Region

    ''' <summary>
    ''' Fills the panel data of the status bar event from the data server; derived classes can
    ''' override it to change the status bar content.
    ''' </summary>
    Protected Overridable Sub GetStatusBarData(ByVal aStatusBar As IGUIStatusBar)
        CStatusBar.GetStatusBarData(m_GUIDataServer, aStatusBar)
    End Sub

End Class
