' Hosts a WinForms status bar inside a mediator colleague control and keeps its nine panels in
' step with state events from the mediator. At construction each WinForms StatusBarPanel is
' created in a fixed order and paired with a CPanel in m_Panels. Per-panel initializers then give
' each CPanel one state object per enum value and register images in m_Images, from which GetIcon
' builds the icons stored in those states. At run time UpdateGUI turns mediator events into
' SetState calls on the matching CPanel. State and property changes come back through m_Panels'
' StateChanged and PanelPropertyChanged events, whose handlers copy icon, text, tooltip and
' minimum width onto the WinForms panel at the same position, run the icon timer and show or hide
' the progress bar. The shared GetStatusBarData fills state texts and tooltips of an IGUIStatusBar
' from dictionary texts, and configure or update events copy such panels in, apply configuration
' entries and recompute widths.
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Controls.NavigationArea
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing

Namespace StatusBar
''' <summary>
''' ExpandableObjectConverter lets a property grid show this control's nested properties as an
''' expandable node.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Public Class CStatusBar
    Inherits CCommonGUIColleague

    ''' <summary>
    ''' Fixed text minimum width in pixels, passed as the second argument of every
    ''' CPanel.SetMinWidth call next to the image-based width.
    ''' </summary>
    Private Const cMinPanelTextWidth As Integer = 70
	''' <summary>
	''' Multiplier on the image list's image width for the image-based minimum width; with 1.0 a
	''' 16-pixel image list yields 16.
	''' </summary>
	Private Const cMinPanelImageWidthFactor As Double = 1
    ''' <summary>
    ''' Upper bound in pixels that AdjustStatusBarPanelWidth clamps a measured width to, unless the
    ''' panel's own MinWidth is already larger.
    ''' </summary>
    Private Const cMaxPanelWidth As Integer = 200

    ''' <summary>
    ''' Holds one CPanel per StatusBarPanels value, added by InitializePanels in enum order;
    ''' declared WithEvents so m_Panels_StateChanged and m_Panels_PanelPropertyChanged mirror each
    ''' CPanel change onto the WinForms panel at the same position.
    ''' </summary>
    Private WithEvents m_Panels As CPanelCollection = New CPanelCollection

	''' <summary>
	''' Frees the native icon handle created by Bitmap.GetHicon in GetIcon; Icon.FromHandle does not
	''' take ownership of that handle, so it has to be destroyed explicitly.
	''' </summary>
	Private Declare Function DestroyIcon Lib "user32.dll" (ByVal handle As IntPtr) As Boolean

	''' <summary>
	''' One registered image for a panel type and state; IconIndex separates several images of the
	''' same state, with 0 for the state's main icon and 1 for the image looked up for its Icon2.
	''' </summary>
	Friend Class CImage
		''' <summary>
		''' Registers an image with IconIndex 0 and AnimatedIcon False, the form every panel
		''' initializer uses for a state's main icon.
		''' </summary>
		Friend Sub New(ByVal aPanelType As StatusBarPanels, ByVal stateEnumIndex As Integer, ByVal aImage As Image)
			Me.m_PanelType = aPanelType
			Me.m_StateEnum = stateEnumIndex
			Me.m_Image = aImage
		End Sub

		''' <summary>
		''' Registers an image under an explicit icon index; InitializeCommunicationInProgressPanel
		''' uses it with index 1 and AnimatedIcon True for the rotated InProgress image.
		''' </summary>
		Friend Sub New(ByVal aPanelType As StatusBarPanels, ByVal stateEnumIndex As Integer, ByVal aIconIndex As Integer, ByVal aAnimatedIcon As Boolean, ByVal aImage As Image)
			Me.m_PanelType = aPanelType
			Me.m_StateEnum = stateEnumIndex
			Me.m_Image = aImage
			Me.m_IconIndex = aIconIndex
			Me.m_AnimatedIcon = aAnimatedIcon
		End Sub

		Friend Property PanelType() As StatusBarPanels
			Get
				Return Me.m_PanelType
			End Get
			Set(ByVal Value As StatusBarPanels)
				Me.m_PanelType = Value
			End Set
		End Property

		''' <summary>
		''' Holds the state enum value as a plain Integer, so one class serves the state enums of
		''' every panel.
		''' </summary>
		Friend Property State() As Integer
			Get
				Return Me.m_StateEnum
			End Get
			Set(ByVal Value As Integer)
				Me.m_StateEnum = Value
			End Set
		End Property

		Friend Property Image() As Image
			Get
				Return Me.m_Image
			End Get
			Set(ByVal Value As Image)
				Me.m_Image = Value
			End Set
		End Property

		Friend Property IconIndex() As Integer
			Get
				Return m_IconIndex
			End Get
			Set(ByVal Value As Integer)
				m_IconIndex = Value
			End Set
		End Property

		Friend Property AnimatedIcon() As Boolean
			Get
				Return m_AnimatedIcon
			End Get
			Set(ByVal Value As Boolean)
				m_AnimatedIcon = Value
			End Set
		End Property

		''' <summary>
		''' Defaults to 0 so images built with the short constructor are found by the two-argument
		''' lookup.
		''' </summary>
		Private m_IconIndex As Integer = 0
		Private m_AnimatedIcon As Boolean
		Private m_Image As Image
		Private m_PanelType As StatusBarPanels
		Private m_StateEnum As Integer
	End Class

	''' <summary>
	''' List of CImage entries searched linearly by panel type, state and icon index; duplicates are
	''' not rejected, so with two matches the lookup returns the one added first.
	''' </summary>
	Friend Class CImageCollection
		Inherits CollectionBase

		''' <summary>
		''' Positional access; the returned entry is also remembered in m_curItem.
		''' </summary>
		Default Friend Property Item(ByVal index As Integer) As CImage
			Get
				Me.m_curItem = CType(List.Item(index), CImage)
				Return Me.m_curItem
			End Get
			Set(ByVal Value As CImage)
				List.Item(index) = Value
			End Set
		End Property

		''' <summary>
		''' Shorthand for icon index 0, the main image of a state.
		''' </summary>
		Default Friend ReadOnly Property Item(ByVal aPanelType As StatusBarPanels, ByVal aStateIdx As Integer) As CImage
			Get
				'- Return the Image with the given panelType and stateIndex
				Return Me.Item(aPanelType, aStateIdx, 0)
			End Get
		End Property

		''' <summary>
		''' Scans in insertion order and returns the first entry matching all three keys, or Nothing
		''' when none matches. GetIcon treats Nothing as no icon, which is what every index-1 lookup
		''' gets except CommunicationInProgress InProgress.
		''' </summary>
		Default Friend ReadOnly Property Item(ByVal aPanelType As StatusBarPanels, ByVal aStateIdx As Integer, ByVal aIconIndex As Integer) As CImage
			Get
				'- Return the Image with the given panelType and stateIndex
				Me.m_curItem = Nothing

				Dim img As CImage
				For Each img In MyBase.List
					If img.PanelType = aPanelType _
					   AndAlso img.State = aStateIdx _
					   AndAlso img.IconIndex = aIconIndex _
					Then
						Me.m_curItem = img
						Exit For
					End If
				Next
				Return Me.m_curItem
			End Get
		End Property


		''' <summary>
		''' Appends the entry and returns its list position from IList.Add; an entry with a key
		''' already present is appended as well and stays hidden behind the earlier match.
		''' </summary>
		Friend Function Add(ByVal aImage As CImage) As Integer
			'-Add a Image-object to the collection
			Add = MyBase.List.Add(aImage)
			Me.m_curItem = aImage
		End Function

		''' <summary>
		''' Matching uses Equals, which for CImage is reference identity because the class does not
		''' override it.
		''' </summary>
		Friend Sub Remove(ByVal value As CImage)
			'-Remove the state 'value' from the collection
			List.Remove(value)
		End Sub

		''' <summary>
		''' Last entry returned or added; the lookups also return their result directly.
		''' </summary>
		Private m_curItem As CImage
	End Class

    ''' <summary>
    ''' PostInitializeComponent uses the components container and the designer-declared fields, so
    ''' it has to stay after InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.PostInitializeComponent()
    End Sub

    ''' <summary>
    ''' Exposes the CPanel model collection; setting states on these panels is what changes the
    ''' visible status bar.
    ''' </summary>
    Public ReadOnly Property Panels() As CPanelCollection
        Get
            Return m_Panels
        End Get
    End Property

    ' Post-initialize a control which will create all necessary sub-controls
    Private Sub PostInitializeComponent()
		'- Create the StatusBar sub-control and its child controls
		Me.m_Statusbar = New CColoredStatusbar()
		' The nine WinForms panels below are added in the order of the StatusBarPanels values.
		' Later code indexes m_Statusbar.Panels by CInt(PanelType) and by the same position as
		' m_Panels, so reordering these additions would show each state on the wrong panel.
		Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
		'
		'- Connection panel for green/red icon
		Me.m_PnlConnection = New System.Windows.Forms.StatusBarPanel()
		' AutoSize None leaves the width to AdjustStatusBarPanelWidth and to the MinWidth copied
		' from each CPanel.
		Me.m_PnlConnection.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlConnection)

		'- Communication in progress
		Me.m_PnlCommunicationInProgress = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlCommunicationInProgress.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlCommunicationInProgress)

		'- DataSource panel for FDT data/device icon
		Me.m_PnlDataSource = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlDataSource.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlDataSource)

		'- InstanceDataSet panel for Init/Modified/Valid/Invalid
		Me.m_PnlInstanceDataSet = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlInstanceDataSet.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlInstanceDataSet)

		'- ApplicationStatus panel for Unchanged/Modified/Invalid/Insecure
		Me.m_PnlApplicationStatus = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlApplicationStatus.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlApplicationStatus)

		'- DirectMode panels for Inactive/Active DirectModeActive
		Me.m_PnlDirectMode = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlDirectMode.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlDirectMode)

		'- Device diagnosis panel for Unknown/failure/function check/off spec/maintenance
		Me.m_PnlDeviceDiagnosis = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlDeviceDiagnosis.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlDeviceDiagnosis)

		'- User role panel for Observer/Operator/Maintenance/PlanningEngineer/Administrator/OEM
		Me.m_PnlUserRole = New System.Windows.Forms.StatusBarPanel()
		Me.m_PnlUserRole.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.None
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlUserRole)

		'- Progress panel 
		Me.m_PnlProgress = New System.Windows.Forms.StatusBarPanel()
        ' Spring lets the progress panel take the remaining width; AdjustStatusBarPanelWidth skips
        ' Spring panels, and m_Statusbar_Layout places ProgressBar1 over this panel.
        Me.m_PnlProgress.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
		'
		' Add the panel to the collection
		Me.m_Statusbar.Panels.Add(Me.m_PnlProgress)

		'--- 
		'- Tell the status bar that it is docked, at the bottom of the users control.
		Me.m_Statusbar.Dock = System.Windows.Forms.DockStyle.Bottom

		' Make the panels visible
		Me.m_Statusbar.ShowPanels = True

		'- Connection icon timer
		Me.m_TimerIcon = New System.Windows.Forms.Timer()
		' A tick every 500 ms advances the animated icon of the communication-in-progress panel;
		' m_Panels_StateChanged starts the timer only while that panel is InProgress.
		Me.m_TimerIcon.Interval = 500

		' Add the StatusBar sub-control to the users control
		Me.Controls.Add(Me.m_Statusbar)

		' Add the progress control on top of the color panel on the status bar
		Me.InitializePanels(New CComponents(components).ImageListStatusBarSG11)
		' The progress bar is a child of the status bar, so the bounds set in m_Statusbar_Layout
		' are relative to the status bar. It stays hidden until the Progress panel enters
		' InProgress.
		Me.m_Statusbar.Controls.Add(Me.ProgressBar1)
		Me.ProgressBar1.Visible = False

		' Runs last, after the panels have been initialized, so icons already placed on the
		' WinForms panels count toward the height.
		ValidateStatusBarHeight(Me.m_Statusbar)
    End Sub


	''' <summary>
	''' Enum.GetValues returns the values in ascending order, so m_Panels receives its CPanels in
	''' the same order as the WinForms panels were added. Each CPanel is then filled with its
	''' states. Each per-panel initializer registers a state's image in m_Images inside its loop
	''' before calling GetIcon for that state.
	''' </summary>
	Private Sub InitializePanels(ByVal aImageList As ImageList)
		Dim panelType As StatusBarPanels
		Dim aPanel As CPanel

		'- Add panels and all their states
		For Each panelType In System.Enum.GetValues(GetType(StatusBarPanels))
			aPanel = New CPanel(panelType)
			Me.m_Panels.Add(aPanel)
			Me.InitializePanelStates(panelType, aPanel, aImageList)
		Next
	End Sub

	''' <summary>
	''' Builds an Icon for the registered image of (panel type, state, icon index). A missing entry
	''' or an entry without an image yields Nothing, and UserRole always yields Nothing. The image
	''' is copied to a Bitmap, turned into a native icon handle, wrapped by Icon.FromHandle and then
	''' copied into a new Icon, so the temporary bitmap and handle can be released while the
	''' returned Icon stays usable.
	''' </summary>
	Private Function GetIcon(ByVal aPanelType As StatusBarPanels, ByVal aStateIdx As Integer, ByVal aIconIndex As Integer) As Icon
		' Demand from performance team: No icon for user role.
		Dim resultIcon As Icon = Nothing

		'- Get the index in the image list
		Dim imageEntry As CImage = Me.m_Images(aPanelType, aStateIdx, aIconIndex)

		'- Check the image and callback were initialised
		If imageEntry Is Nothing Then Return Nothing
		Dim sourceImage As Image = imageEntry.Image
		If sourceImage Is Nothing Then Return Nothing

		'- Use the bitmap to create the icon 
		If aPanelType <> StatusBarPanels.UserRole Then
			Dim tmpBitmap As New System.Drawing.Bitmap(sourceImage)
			' GetHicon allocates an unmanaged icon handle; FromHandle wraps it without owning it.
			Dim tmpIcon As System.Drawing.Icon = System.Drawing.Icon.FromHandle(tmpBitmap.GetHicon())
			tmpBitmap.Dispose()
			If Not (tmpIcon Is Nothing) Then
				' The copy gets its own handle, so destroying the temporary handle on the next
				' line does not affect the returned icon.
				resultIcon = New System.Drawing.Icon(tmpIcon, tmpIcon.Size)
				DestroyIcon(tmpIcon.Handle)
			End If
		End If

		'-  Return the Icon
		Return resultIcon
	End Function

	''' <summary>
	''' Main icon lookup, icon index 0.
	''' </summary>
	Private Function GetIcon(ByVal aPanelType As StatusBarPanels, ByVal aStateIdx As Integer) As Icon
		Return GetIcon(aPanelType, aStateIdx, 0)
	End Function

	''' <summary>
	''' Adds one CConnectionState per value from CEnumValues.GetValues, with default text and
	''' tooltip taken from enum names. It registers each state's image and stores the resulting
	''' icon. For example, ConnectionStates.None gets the text with "None" removed and the tooltip
	''' "Connection". GetStatusBarConnectionData assigns the dictionary texts for the same states.
	''' </summary>
	Private Sub InitializeConnectionPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim connectionStateEnum As Type = GetType(ConnectionStates)
		Dim connectionState As CConnectionState
		Dim aState As ConnectionStates

		For Each aState In CEnumValues.GetValues(connectionStateEnum)
			connectionState = New CConnectionState
			' The state is added to the panel first and then filled in place, so the panel's entry
			' and the local variable are the same object.
			aPanel.ConfiguredStates.Add(connectionState)
			connectionState.State = aState
			connectionState.Text = aState.ToString.Replace("None", "")
			connectionState.ToolTipText = StatusBarPanels.Connection.ToString.Replace("None", "")
			'
			Select Case aState
				' Several values share one image: inConnectMask and Connecting both use image 1,
				' and InCommunicationMask and DisconnectedMask both use image 5. A value not
				' listed in this Select registers no image, and GetIcon then returns Nothing for
				' it.
				Case ConnectionStates.inConnectMask, ConnectionStates.Connecting
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(1)))
				Case ConnectionStates.Disconnected
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(4)))
				Case ConnectionStates.Disconnecting
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(3)))
				Case ConnectionStates.InCommunicationMask, ConnectionStates.DisconnectedMask
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(5)))
				Case ConnectionStates.None
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(0)))
				Case ConnectionStates.Connected
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(2)))
				Case ConnectionStates.CommunicationSet
					' Images are taken from the list by position, so the image list must hold at
					' least 22 images here, or the indexer throws.
					m_Images.Add(New CImage(StatusBarPanels.Connection, aState, aImageList.Images(21)))
			End Select

			'- Save the icon in a 'state'
			connectionState.Icon = Me.GetIcon(StatusBarPanels.Connection, aState)
		Next

		' The connection panel shows its text next to the icon.
		aPanel.TextVisible = True
		' Image-based width first, fixed text minimum second; with a 16-pixel image list this
		' passes (16, 70).
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		' Disconnected is the shown state until UpdateGUI reports another one.
		aPanel.InitializeState(ConnectionStates.Disconnected)
	End Sub

	''' <summary>
	''' Follows the connection panel pattern, except that InProgress gets two images. Image 6 goes
	''' at icon index 0 for the state icon. A version rotated 90 degrees clockwise goes at icon
	''' index 1 and is stored as the state's Icon2, which m_TimerIcon_Tick drives through
	''' ChangeAnimatedIcon.
	''' </summary>
	Private Sub InitializeCommunicationInProgressPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim communicationInProgressStateEnum As Type = GetType(CommunicationInProgressStates)
		Dim panelState As CCommunicationInProgressState
		Dim state As CommunicationInProgressStates

		For Each state In CEnumValues.GetValues(communicationInProgressStateEnum)
			' Initialize its child states
			panelState = New CCommunicationInProgressState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.CommunicationInProgress.ToString.Replace("None", "")
			Dim img As Image

			Select Case state
				Case CommunicationInProgressStates.None
					Me.m_Images.Add(New CImage(StatusBarPanels.CommunicationInProgress, state, aImageList.Images(0)))
				Case CommunicationInProgressStates.InProgress
					Me.m_Images.Add(New CImage(StatusBarPanels.CommunicationInProgress, state, aImageList.Images(6)))
					img = aImageList.Images(6)
					'- To rotate reverse we need System.Drawing.RotateFlipType.RotateNoneFlipY
					'   To rotate clockwise we need System.Drawing.RotateFlipType.Rotate90FlipNone
					img.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
					' Registered with icon index 1 and AnimatedIcon True; this is the only index-1
					' image put into m_Images.
					Me.m_Images.Add(New CImage(StatusBarPanels.CommunicationInProgress, state, 1, True, img))
			End Select

			'- Save the icon in a 'state'
			panelState.Icon = Me.GetIcon(StatusBarPanels.CommunicationInProgress, state)
			' For None no index-1 image exists, so GetIcon returns Nothing and Icon2 is set to
			' Nothing for that state.
			panelState.SetIcon(Me.GetIcon(StatusBarPanels.CommunicationInProgress, state, 1), CState.Icons.Icon2, True)
		Next

		' Icon only; with TextVisible False, GetPanelText gives an empty string for this panel.
		aPanel.TextVisible = False
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(CommunicationInProgressStates.None)
	End Sub

	''' <summary>
	''' Data source states share images: None, Initial and Dataset use image 7, Device uses 8,
	''' DatasetDevice uses 9, and every locked variant uses 10.
	''' </summary>
	Private Sub InitializeDataSourcePanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim dataSourceStateEnum As Type = GetType(DataSourceStates)
		Dim panelState As CDataSourceState
		Dim state As DataSourceStates

        ' Initialize its child states
        For Each state In CEnumValues.GetValues(dataSourceStateEnum)
            panelState = New CDataSourceState()
            aPanel.ConfiguredStates.Add(panelState)
            panelState.State = state
            panelState.Text = state.ToString.Replace("None", "")
            panelState.ToolTipText = StatusBarPanels.DataSource.ToString.Replace("None", "")

            Select Case state
                ' 44468
                Case DataSourceStates.None, DataSourceStates.Initial
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(7)))
                Case DataSourceStates.InitialLockedByBatch
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))
                Case DataSourceStates.Dataset
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(7)))
                Case DataSourceStates.Device
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(8)))
                Case DataSourceStates.DatasetLockedByBatch
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))
                Case DataSourceStates.DeviceLockedByBatch
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))
                Case DataSourceStates.DatasetDevice
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(9)))
                Case DataSourceStates.DatasetDeviceLockedByBatch
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))
                Case DataSourceStates.DatasetLockedDevice
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))
                Case DataSourceStates.DatasetLockedDeviceLockedByBatch
                    Me.m_Images.Add(New CImage(StatusBarPanels.DataSource, state, aImageList.Images(10)))

            End Select

            '- Save the icon in a 'state'
            panelState.Icon = Me.GetIcon(StatusBarPanels.DataSource, state)
            ' No data source state registers an index-1 image, so this sets Icon2 to Nothing for
            ' each state.
            panelState.SetIcon(Me.GetIcon(StatusBarPanels.DataSource, state, 1), CState.Icons.Icon2, False)
        Next

		'- Initialize Configured states
		aPanel.TextVisible = True
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		' The data source panel starts in Initial rather than None.
		aPanel.InitializeState(DataSourceStates.Initial)
	End Sub

	''' <summary>
	''' All instance data set states except AllDataLoaded share image 22; AllDataLoaded uses image
	''' 0. Only the main icon is set, no Icon2.
	''' </summary>
	Private Sub InitializeInstanceDataSetPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim instanceDataSetStateEnum As Type = GetType(InstanceDataSetStates)
		Dim panelState As CInstanceDataSetState
		Dim state As InstanceDataSetStates

		'-Initialize its child states
		For Each state In CEnumValues.GetValues(instanceDataSetStateEnum)
			panelState = New CInstanceDataSetState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.InstanceDataSet.ToString.Replace("None", "")

			Select Case state
				Case InstanceDataSetStates.None
					Me.m_Images.Add(New CImage(StatusBarPanels.InstanceDataSet, state, aImageList.Images(22)))
				Case InstanceDataSetStates.Initial
					Me.m_Images.Add(New CImage(StatusBarPanels.InstanceDataSet, state, aImageList.Images(22)))
				Case InstanceDataSetStates.AllDataLoaded
					Me.m_Images.Add(New CImage(StatusBarPanels.InstanceDataSet, state, aImageList.Images(0)))
				Case InstanceDataSetStates.InvalidModified
					Me.m_Images.Add(New CImage(StatusBarPanels.InstanceDataSet, state, aImageList.Images(22)))
				Case InstanceDataSetStates.ValidModified
					Me.m_Images.Add(New CImage(StatusBarPanels.InstanceDataSet, state, aImageList.Images(22)))
			End Select

			'- Save the icon in a 'state'
			panelState.Icon = Me.GetIcon(StatusBarPanels.InstanceDataSet, state)
		Next

		'- Initialize Configured states
		aPanel.TextVisible = False
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(InstanceDataSetStates.Initial)
	End Sub

	''' <summary>
	''' None, UnChanged and Insecure share image 0, Modified uses 11 and Invalid uses 12. The panel
	''' starts in None, which is also what NodeStateToApplicationState returns for unmapped node
	''' states.
	''' </summary>
	Private Sub InitializeApplicationStatusPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim applicationStatusStateEnum As Type = GetType(ApplicationStatusStates)
		Dim panelState As CApplicationStatusState
		Dim state As ApplicationStatusStates

		'-Initialize its child states
		For Each state In CEnumValues.GetValues(applicationStatusStateEnum)
			panelState = New CApplicationStatusState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.ApplicationStatus.ToString.Replace("None", "")

			Select Case state
				Case ApplicationStatusStates.None
					Me.m_Images.Add(New CImage(StatusBarPanels.ApplicationStatus, state, aImageList.Images(0)))
				Case ApplicationStatusStates.UnChanged
					Me.m_Images.Add(New CImage(StatusBarPanels.ApplicationStatus, state, aImageList.Images(0)))
				Case ApplicationStatusStates.Modified
					Me.m_Images.Add(New CImage(StatusBarPanels.ApplicationStatus, state, aImageList.Images(11)))
				Case ApplicationStatusStates.Invalid
					Me.m_Images.Add(New CImage(StatusBarPanels.ApplicationStatus, state, aImageList.Images(12)))
				Case ApplicationStatusStates.Insecure
					Me.m_Images.Add(New CImage(StatusBarPanels.ApplicationStatus, state, aImageList.Images(0)))
			End Select

			'- Save the icon in a 'state'
			panelState.Icon = Me.GetIcon(StatusBarPanels.ApplicationStatus, state)
			' No application status state registers an index-1 image, so Icon2 is set to Nothing
			' for each state.
			panelState.SetIcon(Me.GetIcon(StatusBarPanels.ApplicationStatus, state, 1), CState.Icons.Icon2, False)
		Next

		'- Initialize Configured states
		aPanel.TextVisible = False
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(ApplicationStatusStates.None)
	End Sub

	''' <summary>
	''' Only DirectModeActive has its own image (19); None uses image 0.
	''' </summary>
	Private Sub InitializeDirectModePanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim directModeStateEnum As Type = GetType(DirectModeStates)
		Dim panelState As CDirectModeState
		Dim state As DirectModeStates

		'-Initialize its child states
		For Each state In CEnumValues.GetValues(directModeStateEnum)
			panelState = New CDirectModeState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.DirectMode.ToString.Replace("None", "")

			Select Case state
				Case DirectModeStates.None
					Me.m_Images.Add(New CImage(StatusBarPanels.DirectMode, state, aImageList.Images(0)))
				Case DirectModeStates.DirectModeActive
					Me.m_Images.Add(New CImage(StatusBarPanels.DirectMode, state, aImageList.Images(19)))
			End Select

			'- Save the icon in a 'state'
			panelState.Icon = Me.GetIcon(StatusBarPanels.DirectMode, state)
		Next

		'- Initialize Configured states
		aPanel.TextVisible = False
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(DirectModeStates.None)
	End Sub

	''' <summary>
	''' Failure through Valid use images 13 to 17, Inactive uses 23 when the list is long enough,
	''' and None uses 0.
	''' </summary>
	Private Sub InitializeDeviceDiagnosisPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim deviceDiagnosisStateEnum As Type = GetType(DeviceDiagnosisStates)
		Dim panelState As CDeviceDiagnosisState
		Dim state As DeviceDiagnosisStates

		'-Initialize its child states
		For Each state In CEnumValues.GetValues(deviceDiagnosisStateEnum)
			panelState = New CDeviceDiagnosisState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.DeviceDiagnosis.ToString.Replace("None", "")

			Select Case state
				Case DeviceDiagnosisStates.Failure
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(13)))
				Case DeviceDiagnosisStates.FunctionCheck
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(14)))
				Case DeviceDiagnosisStates.OffSpec
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(15)))
				Case DeviceDiagnosisStates.Maintenance
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(16)))
				Case DeviceDiagnosisStates.Valid
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(17)))
				Case DeviceDiagnosisStates.Inactive
					' With exactly 23 images (indices 0 to 22), index 23 would throw, so Inactive
					' falls back to image 0.
					If aImageList.Images.Count > 23 Then
						Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(23)))
					Else
						Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(0)))
					End If
				Case DeviceDiagnosisStates.None
					Me.m_Images.Add(New CImage(StatusBarPanels.DeviceDiagnosis, state, aImageList.Images(0)))
			End Select

			'- Save the icon in a 'state'
			panelState.Icon = Me.GetIcon(StatusBarPanels.DeviceDiagnosis, state)
		Next

		'- Initialize Configured states
		aPanel.TextVisible = False
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(DeviceDiagnosisStates.None)
	End Sub

	''' <summary>
	''' Creates the role states with text only. No images are registered and GetIcon is not called,
	''' in line with GetIcon returning Nothing for UserRole. The text is visible so the role name
	''' shows, and Observer is the initial role.
	''' </summary>
	Private Sub InitializeUserRolePanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim userRoleStateEnum As Type = GetType(UserRoleStates)
		Dim panelState As CUserRoleState
		Dim state As UserRoleStates

		'-Initialize its child states
		For Each state In CEnumValues.GetValues(userRoleStateEnum)
			panelState = New CUserRoleState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.UserRole.ToString.Replace("None", "")
		Next

		aPanel.TextVisible = True
		aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(UserRoleStates.Observer)
	End Sub

	''' <summary>
	''' Creates progress states without images and with hidden text, enumerating through
	''' [Enum].GetValues instead of CEnumValues. The visible bar is ProgressBar1, which
	''' m_Panels_StateChanged shows while the state is InProgress.
	''' </summary>
	Private Sub InitializeProgressPanel(ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Dim progressStateEnum As Type = GetType(ProgressStates)
		Dim panelState As CProgressState
		Dim state As ProgressStates

		'-Initialize its child states
		For Each state In [Enum].GetValues(progressStateEnum)
			panelState = New CProgressState
			aPanel.ConfiguredStates.Add(panelState)
			panelState.State = state
			panelState.Text = state.ToString.Replace("None", "")
			panelState.ToolTipText = StatusBarPanels.Progress.ToString.Replace("None", "")
		Next

		aPanel.TextVisible = False
        aPanel.SetMinWidth(CInt(aImageList.ImageSize.Width * cMinPanelImageWidthFactor), cMinPanelTextWidth)
		aPanel.InitializeState(ProgressStates.None)
	End Sub

	''' <summary>
	''' Dispatches to the initializer for the panel type; a StatusBarPanels value not listed here
	''' leaves its CPanel without configured states.
	''' </summary>
	Private Sub InitializePanelStates(ByVal ePanelType As StatusBarPanels, ByVal aPanel As CPanel, ByVal aImageList As ImageList)
		Select Case ePanelType
			Case StatusBarPanels.Connection
				Me.InitializeConnectionPanel(aPanel, aImageList)

			Case StatusBarPanels.CommunicationInProgress
				InitializeCommunicationInProgressPanel(aPanel, aImageList)

			Case StatusBarPanels.DataSource
				InitializeDataSourcePanel(aPanel, aImageList)

			Case StatusBarPanels.InstanceDataSet
				InitializeInstanceDataSetPanel(aPanel, aImageList)

			Case StatusBarPanels.ApplicationStatus
				InitializeApplicationStatusPanel(aPanel, aImageList)

			Case StatusBarPanels.DirectMode
				Me.InitializeDirectModePanel(aPanel, aImageList)

			Case StatusBarPanels.DeviceDiagnosis
				Me.InitializeDeviceDiagnosisPanel(aPanel, aImageList)

			Case StatusBarPanels.UserRole
				Me.InitializeUserRolePanel(aPanel, aImageList)

			Case StatusBarPanels.Progress
				InitializeProgressPanel(aPanel, aImageList)
		End Select
	End Sub

	''' <summary>
	''' Sets the height to the largest of 22 pixels, each panel icon's height and the font height,
	''' and assigns Size only when the height differs. For example, icons 16 high with a font 25
	''' high give 25, while a font 15 high leaves the 22-pixel floor.
	''' </summary>
	Private Sub ValidateStatusBarHeight(ByVal aStatusBar As System.Windows.Forms.StatusBar)
		' The default height of the status bar is too low
		If aStatusBar Is Nothing Then Exit Sub

		Dim iconHeight As Integer
		Dim sbarHeight As Integer = 22
		Dim aPanel As StatusBarPanel
		For Each aPanel In aStatusBar.Panels
			If Not aPanel.Icon Is Nothing Then
				iconHeight = aPanel.Icon.Size.Height
				If sbarHeight < iconHeight Then
					sbarHeight = iconHeight
				End If
			End If
		Next

		If sbarHeight < aStatusBar.Font.Height Then sbarHeight = aStatusBar.Font.Height

		If aStatusBar.Size.Height <> sbarHeight Then
			aStatusBar.Size = New Size(aStatusBar.Width, sbarHeight)
		End If
	End Sub

    ''' <summary>
    ''' Converts the color to a Win32 COLORREF and sends the message code shown to the given window
    ''' handle. A zero SendMessage result is reported as False; SetConfiguration does not look at
    ''' the result.
    ''' </summary>
    Private Function SetProgressBarBackcolor(ByVal aHandle As IntPtr, ByVal aColor As System.Drawing.Color) As Boolean
        Dim lColor As Integer
        Dim i As Integer

        ' Convert color to long
        lColor = Drawing.ColorTranslator.ToWin32(aColor)
		' Set new color
		i = CGUIHelpers.SendMessage(aHandle, &H2001, 0, lColor)

        ' Check result
        If i = 0 Then
            ' An error occurred.
            Return False
        Else
            Return True
        End If
    End Function

	''' <summary>
	''' Same steps as SetProgressBarBackcolor with a different message code; a zero result is
	''' reported as False and is not checked by SetConfiguration.
	''' </summary>
	Private Function SetProgressBarBarcolor(ByVal aHandle As IntPtr, ByVal aBarColor As Drawing.Color) As Boolean
        Dim lColor As Integer
        Dim i As Integer

        ' Convert color to long
        lColor = Drawing.ColorTranslator.ToWin32(aBarColor)

		' Set new bar color
        i = CGUIHelpers.SendMessage(aHandle, &H409, 0, lColor)

		' Check result
        If i = 0 Then
            ' An error occurred.
            Return False
        Else
            Return True
        End If
    End Function

	''' <summary>
	''' Applies each configuration entry by key. A recognized key with a usable value sets
	''' bConfigured. A recognized key with an unusable value produces an ErrorInProduct message
	''' naming the configuration table and key. An unknown key produces a Warning. Both messages go
	''' out through ChangedGUI. Hashtable key order is unspecified, so no entry may depend on
	''' another being applied first.
	''' </summary>
	Private Sub SetConfiguration(ByVal aConfEntries As Hashtable, ByVal applPath As String)
		Dim confEntry As String
		Dim bConfigured As Boolean
		Dim nefEntries As Boolean

		'- Save the configuration entries to this object
		'- Change the status bar control appropriately

		For Each confEntry In aConfEntries.Keys
			' Both flags are reset for each entry, so one entry's outcome never carries into the
			' next.
			bConfigured = False
			nefEntries = False

			Select Case confEntry
				Case "BACKCOLOR"
					Dim aColor As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(confEntry).ToString)
					' An empty Color counts as an unusable value and leads to the error message.
					If Not aColor.IsEmpty Then
						Me.BackColor = aColor
						bConfigured = True
					End If

				Case "PANEL_BACKCOLOR"
					Dim aColor As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(confEntry).ToString)
					If Not aColor.IsEmpty Then
						Me.m_Statusbar.PanelBackColor = aColor
						' The panel background color is also sent to the native progress bar.
						SetProgressBarBackcolor(ProgressBar1.Handle, aColor)
						bConfigured = True
					End If

				Case "PANEL_PROGRESS_BARCOLOR"
					Dim aColor As Color = CGUIHelpers.ColorFromConfiguration(aConfEntries.Item(confEntry).ToString)
					If Not aColor.IsEmpty Then
						SetProgressBarBarcolor(ProgressBar1.Handle, aColor)
						bConfigured = True
					End If

				Case "NO_VISUAL_STYLES"
					Dim tempStr As String = aConfEntries.Item(confEntry).ToString().Trim()
					' Only True or False, in any case and after trimming, are accepted; for
					' example "yes" or "1" is rejected before CBool would convert it.
					If String.Compare(tempStr, Boolean.FalseString, True) = 0 Or _
						String.Compare(tempStr, Boolean.TrueString, True) = 0 Then

						' True calls SetNoVisualStyles on the status bar and SetNoWindowTheme on
						' the progress bar handle; False is accepted but changes nothing.
						If (CBool(tempStr)) Then
							Me.m_Statusbar.SetNoVisualStyles()
							Dim success As Boolean = CGUIHelpers.SetNoWindowTheme(Me.ProgressBar1.Handle)
						End If
						bConfigured = True
					End If

				Case "PANEL_3D_VIEW"
					Dim tempStr As String = aConfEntries.Item(confEntry).ToString().Trim()
					If String.Compare(tempStr, Boolean.FalseString, True) = 0 Or _
						String.Compare(tempStr, Boolean.TrueString, True) = 0 Then

						' True gives sunken panel borders, False gives none.
						If (CBool(tempStr)) Then
							Me.m_Statusbar.PanelBorderStyle = StatusBarPanelBorderStyle.Sunken
						Else
							Me.m_Statusbar.PanelBorderStyle = StatusBarPanelBorderStyle.None
						End If
						bConfigured = True
					End If

				Case "PANEL_TOP_WIDTH"
					Dim value As Object = aConfEntries.Item(confEntry)
					If IsNumeric(value) Then
						' After IsNumeric, Val gives a Double that must lie strictly between
						' Int32.MinValue and Int32.MaxValue before CInt. CInt rounds halves to
						' even, so "2.5" gives 2 and "3.5" gives 4.
						Dim newWidth As Double = Val(value)
						If newWidth > System.Int32.MinValue AndAlso _
						   newWidth < System.Int32.MaxValue Then
							Me.m_Statusbar.PanelBorderTopWidth = CInt(newWidth)
							bConfigured = True
						End If
					End If

				Case "PANEL_GAP_WIDTH"
					Dim value As Object = aConfEntries.Item(confEntry)
					If IsNumeric(value) Then
						Dim newWidth As Double = Val(value)
						If newWidth > System.Int32.MinValue AndAlso _
						   newWidth < System.Int32.MaxValue Then
							Me.m_Statusbar.PanelBorderGapWidth = CInt(newWidth)
							bConfigured = True
						End If
					End If

				Case "PANEL_CONTENT_INDENT"
					Dim value As Object = aConfEntries.Item(confEntry)
					If IsNumeric(value) Then
						Dim newWidth As Double = Val(value)
						If newWidth > System.Int32.MinValue AndAlso _
						   newWidth < System.Int32.MaxValue Then
							Me.m_Statusbar.PanelContentIndent = CInt(newWidth)
							bConfigured = True
						End If
					End If

				Case "INIT_PANELS_AUTOSIZED"
					Dim tempStr As String = aConfEntries.Item(confEntry).ToString().Trim()
					If String.Compare(tempStr, Boolean.FalseString, True) = 0 Or _
						String.Compare(tempStr, Boolean.TrueString, True) = 0 Then

						' Read by AdjustStatusBarPanelWidth: True measures with WinForms Contents
						' autosize, False with DeterminePanelBounds.
						Me.m_InitPanelsAutoSized = CBool(tempStr)
						bConfigured = True
					End If

				Case Else
					' Unknown keys are reported as a warning, while bad values for known keys are
					' reported as an error.
					nefEntries = True
			End Select

			'-Failure
			If Not bConfigured Then
				' The table name in both messages is the enum member name of
				' TableNames.ConfigurationTable.
				Dim tableName As String = System.Enum.GetName(GetType(TableNames), TableNames.ConfigurationTable)
				If nefEntries Then
					'- Write a warning message
					Me.ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.errNoEntryInTable), tableName, confEntry), System.Reflection.MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Warning), Me)
				Else
					'- Write an error message
					Me.ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.errWrongConfEntryInTable), tableName, confEntry), System.Reflection.MethodInfo.GetCurrentMethod, ITracer.RTSeverity.ErrorInProduct), Me)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Measures the WinForms panel's current text with the status bar font, rounding up. It adds
	''' the CPanel's icon width, takes the taller of text and icon, and lets CColoredStatusbar add
	''' the panel's borders. Empty text adds height but no width. Example: text measuring 40.3 ×
	''' 13.2 becomes 41 × 14, and a 16 × 16 icon makes it 57 × 16 before borders.
	''' </summary>
	Private Function DeterminePanelBounds(ByVal aPanel As CPanel) As System.Drawing.Rectangle
		' aPanel.Index picks the WinForms panel by position, relying on m_Panels and
		' m_Statusbar.Panels sharing positions.
		Dim aStatusBarPanel As StatusBarPanel = m_Statusbar.Panels(aPanel.Index)

		Dim maxRect As System.Drawing.Rectangle
		Dim g As System.Drawing.Graphics

		' A Graphics for the status bar window is needed to measure text; it is disposed right
		' after measuring.
		g = System.Drawing.Graphics.FromHwnd(m_Statusbar.Handle)

		'Get the size of the longest text
		Dim maxSize As System.Drawing.Size
        Dim szf As System.Drawing.SizeF = g.MeasureString(aStatusBarPanel.Text, m_Statusbar.Font)
        maxSize = New System.Drawing.Size(CInt(System.Math.Ceiling(szf.Width)), CInt(System.Math.Ceiling(szf.Height)))
        g.Dispose()

		' Create StatusBarPanel from CPanel
		'- Calculate width
		maxRect = New System.Drawing.Rectangle(0, 0, 0, 0)
		With maxRect
			If (aStatusBarPanel.Text.Length > 0) Then
				.Width = maxSize.Width
			End If
			.Height = maxSize.Height
			' Add the icon  to this settings
			If aPanel.Icon IsNot Nothing Then
				.Width += aPanel.Icon.Width
				If aPanel.Icon.Height > .Height Then .Height = aPanel.Icon.Height
			End If
		End With
		'- Add borders
		DeterminePanelBounds = m_Statusbar.GetPanelRectangleByBaseRectangle(m_Statusbar.Panels(aPanel.Index), maxRect)
	End Function

	''' <summary>
	''' Sets the WinForms panel width to fit the longest text among the CPanel's states, clamped by
	''' MinWidth and cMaxPanelWidth. The CPanel is switched to its longest-text state before
	''' measuring and back to its previous state afterwards, so the visible state ends unchanged.
	''' Spring panels and missing panels are left alone.
	''' </summary>
	Private Sub AdjustStatusBarPanelWidth(ByVal aStatusBarPanel As StatusBarPanel, ByVal aPanel As CPanel)
		' AutoSize has three different implementations:
		'	1) Contents: The width of the width is statics and is calculated by using the longest text and icon in the panel.
		'	2) Spring: The panel width is calculated by using the left and right minimum width.
		'	3) None: The user has to do its own calculation and put it at the Min and Max width properties
		If aStatusBarPanel Is Nothing Then Exit Sub
		If aPanel Is Nothing Then Exit Sub
		' WinForms computes Spring widths from the remaining space, so they are not set here.
		If aStatusBarPanel.AutoSize = StatusBarPanelAutoSize.Spring Then Exit Sub

		'Get the panel state
		Dim aPanelState As Integer = aPanel.State

		'Find longest state
		aPanel.SetState(aPanel.LongestTextState)

		' Measured after the switch to the longest-text state, so the width fits the widest state.
		Dim sbarBounds As Integer = aStatusBarPanel.Width

		'Set the maximumwidth by calculating the max with based on the longest text in the collection
		If m_InitPanelsAutoSized Then
			Dim curAutoSize As StatusBarPanelAutoSize = aStatusBarPanel.AutoSize
			' Switching to Contents makes WinForms compute the content width. The original
			' AutoSize is restored right after, so the panel keeps the fixed width assigned below.
			aStatusBarPanel.AutoSize = StatusBarPanelAutoSize.Contents

			'Save the calculated width
			sbarBounds = aStatusBarPanel.Width

			'Set the AutoSize back to its original state
			aStatusBarPanel.AutoSize = curAutoSize
		Else
			sbarBounds = Me.DeterminePanelBounds(aPanel).Width
		End If

		' A MinWidth above 200 wins outright; otherwise the width is raised to MinWidth and capped
		' at 200. With MinWidth 70, a measured 50 gives 70, 120 stays 120 and 250 gives 200; with
		' MinWidth 220 the result is 220.
		If aStatusBarPanel.MinWidth > cMaxPanelWidth Then
			sbarBounds = aStatusBarPanel.MinWidth
		Else
			If sbarBounds < aStatusBarPanel.MinWidth Then sbarBounds = aStatusBarPanel.MinWidth
			If sbarBounds > cMaxPanelWidth Then sbarBounds = cMaxPanelWidth
		End If
		aStatusBarPanel.Width = sbarBounds

		'Set the panel state back to the original state
		aPanel.SetState(aPanelState)
	End Sub

	''' <summary>
	''' Copies the configured states of the matching panel from the incoming IGUIStatusBar into the
	''' live CPanel, then shows the incoming panel's state. A missing incoming or live panel leaves
	''' everything unchanged. States are copied before SetState, so the shown state already uses the
	''' new texts and icons.
	''' </summary>
	Private Sub UpdatePanel(ByVal aPanelID As StatusBarPanels, ByVal aNewStatusBarData As IGUIStatusBar)
		' CType throws InvalidCastException if the incoming panel object is not a CPanel.
		Dim newPanel As CPanel = CType(aNewStatusBarData.Panel(aPanelID), CPanel)
		Dim curPanel As CPanel = Me.Panels(aPanelID)

		If Not (newPanel Is Nothing) Then
			If curPanel Is Nothing Then
				Exit Sub
			End If

			' -Update the panel's configured states with the new configured states
			curPanel.UpdateConfiguredStates(newPanel.ConfiguredStates)
			Dim newState As Integer = newPanel.State
			' - Show the new panel state
			curPanel.SetState(newState)
		End If
	End Sub

	''' <summary>
	''' Maps a navigation node's parameter state to an application status state; any value not
	''' listed becomes None.
	''' </summary>
	Private Function NodeStateToApplicationState(ByVal aParameterState As ParameterState) As ApplicationStatusStates
		Select Case aParameterState
			Case ParameterState.Unchanged
				Return ApplicationStatusStates.UnChanged

			Case ParameterState.Modified
				Return ApplicationStatusStates.Modified

			Case ParameterState.Invalid
				Return ApplicationStatusStates.Invalid

			Case ParameterState.Insecure
				Return ApplicationStatusStates.Insecure

			Case Else
				Return ApplicationStatusStates.None
		End Select
	End Function
  
    ' gets called when the mediator propagates a command to this application item
    Public Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
		' Each panel event casts the data, looks up the panel and calls SetState. The result stays
		' UpdateAccepted unless a needed panel or the navigation root is missing, in which case
		' UpdateFailed is returned. Event ids not listed are accepted without action. The casts
		' assume the data type matches the event id; a mismatch throws InvalidCastException.
		UpdateGUI = CGUIEventData.eResult.UpdateAccepted

		Select Case aEventData.EventId
			Case CGUIEventData.eId.NewCommunicationState
				'- New communication state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.Connection)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				'- Set the new connection state
				Dim newConnectionState As ConnectionStates = aData.ConnectionState

				' Determine communication set state
				If (newConnectionState = ConnectionStates.Disconnected) And Me.m_CommunicationIsSet Then
					' While a communication set is present, a reported Disconnected is shown as
					' CommunicationSet; every other reported state is shown as is.
					newConnectionState = ConnectionStates.CommunicationSet
				End If

				curPanel.SetState(CInt(newConnectionState))

			Case CGUIEventData.eId.CommunicationSetChanged
				'- Communication set changed
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
				' The flag is stored before the panel lookup, so later NewCommunicationState
				' events apply it even if this lookup fails.
				Me.m_CommunicationIsSet = aData.CommunicationIsSet

				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.Connection)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				' Determine communication set state
				If Me.m_CommunicationIsSet Then
					' -> Communication set
					If curPanel.State = ConnectionStates.Disconnected Then
						' Only Disconnected and CommunicationSet are swapped. Setting the flag
						' while Connected leaves Connected shown, and the next Disconnected report
						' then appears as CommunicationSet.
						curPanel.SetState(ConnectionStates.CommunicationSet)
					End If
				Else
					' -> Communication no more set
					If curPanel.State = ConnectionStates.CommunicationSet Then
						curPanel.SetState(ConnectionStates.Disconnected)
					End If
				End If

			Case CGUIEventData.eId.NewCommunicationInProgressState
				'- New CommunicationInProgress state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)
				' The enum value is passed to SetState as an Integer; the panel's configured
				' states must contain it.
				Dim state As CommunicationInProgressStates = aData.CommunicationInProgressState

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.CommunicationInProgress)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				curPanel.SetState(CInt(state))

			Case CGUIEventData.eId.NewDataSourceState
				'- New DataSource state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.DataSource)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				curPanel.SetState(CInt(aData.DataSourceState))

			Case CGUIEventData.eId.NewInstanceDataSetState
				'- New InstanceDataSet state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.InstanceDataSet)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				curPanel.SetState(CInt(aData.InstanceDataSet))

			Case CGUIEventData.eId.NewDeviceDiagnosisState
				'- New DeviceDiagnosis state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.DeviceDiagnosis)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				curPanel.SetState(CInt(aData.DeviceDiagnosisState))

			Case CGUIEventData.eId.NewFDTUserRole
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.UserRole)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				curPanel.SetState(CInt(aData.FDTUserRole))

			Case CGUIEventData.eId.ProgressChanged
				'- New Progress state
				Dim aData As CGUIControlEventData = CType(aEventData, CGUIControlEventData)

				'- Set the new state
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.Progress)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				' Percent 0 starts or restarts the bar, a positive value sets it, and a negative
				' value ends progress. ProgressBar1.Value must stay within the bar's Minimum and
				' Maximum (0 to 100 by default), or the setter throws ArgumentOutOfRangeException.
				If aData.Percent = 0 Then
					Me.ProgressBar1.Value = 0
					curPanel.SetState(CInt(ProgressStates.InProgress))
				ElseIf (aData.Percent > 0) Then
					Me.ProgressBar1.Value = CInt(aData.Percent)
					curPanel.SetState(CInt(ProgressStates.InProgress))
				Else
					' Less than 0, ProgressChange says we are ready
					If Me.ProgressBar1.Value > 0 Then
						' Blocks the calling thread for 500 ms before resetting, so the last value
						' stays on screen for that time; skipped when the bar is already at 0.
						System.Threading.Thread.Sleep(500)
						Me.ProgressBar1.Value = 0
					End If
					' Setting None makes m_Panels_StateChanged hide ProgressBar1.
					curPanel.SetState(CInt(ProgressStates.None))
				End If

			' Copies all nine panels, then applies configuration entries, then recomputes widths.
			' The configuration must come before the width loop because INIT_PANELS_AUTOSIZED
			' changes how widths are measured.
			Case CGUIEventData.eId.ConfigureStatusbar, CGUIEventData.eId.UpdateStatusbar
				'- Configure the status bar with the given new status bar
				Dim aData As CStatusBarEventData = CType(aEventData, CStatusBarEventData)

				'     -Update status bar panels to new StatusBarPanels
				Me.UpdatePanel(StatusBarPanels.Connection, aData)

				Me.UpdatePanel(StatusBarPanels.CommunicationInProgress, aData)

				Me.UpdatePanel(StatusBarPanels.DataSource, aData)

				Me.UpdatePanel(StatusBarPanels.InstanceDataSet, aData)

				Me.UpdatePanel(StatusBarPanels.ApplicationStatus, aData)

				Me.UpdatePanel(StatusBarPanels.DirectMode, aData)

				Me.UpdatePanel(StatusBarPanels.DeviceDiagnosis, aData)

				Me.UpdatePanel(StatusBarPanels.UserRole, aData)

				Me.UpdatePanel(StatusBarPanels.Progress, aData)

				' -If at least one configuration entry is given
				If (Not aData.ConfigurationEntries Is Nothing) AndAlso _
				   (aData.ConfigurationEntries.Count > 0) _
				Then
					'    -Read the status bar configuration
					Me.SetConfiguration(aData.ConfigurationEntries, Nothing)
				End If

				Dim ctr As Integer
				' Pairs each WinForms panel with the CPanel at the same position, relying on both
				' collections following enum order.
				For ctr = 0 To m_Panels.Count - 1
					Me.AdjustStatusBarPanelWidth(m_Statusbar.Panels(ctr), Me.Panels(ctr))
				Next

			' Accepted without any action.
			Case CGUIEventData.eId.GUIConfigChanged

			Case CGUIEventData.eId.NavigationTreeCreated
				'- Read the new root node
				With CType(aEventData, CNavigationAreaEventData)
					' Kept for NavigationUpdateNodeStates, which fails until a tree has been
					' created.
					Me.m_NavigationRootNode = .NavigationNode
				End With

			Case CGUIEventData.eId.NavigationUpdateNodeStates
				If Me.m_NavigationRootNode Is Nothing Then
					' Reports the missing root through ChangedGUI before returning UpdateFailed.
					Me.ChangedGUI(New CGUIControlEventData("ChangeEvents.NavigationUpdateNodeStates: No root node.", System.Reflection.MethodInfo.GetCurrentMethod), Me)
					Return CGUIEventData.eResult.UpdateFailed
				End If

				' The root node's state is mapped through NodeStateToApplicationState before it
				' reaches the panel.
				Dim curPanel As CPanel = Me.Panels(StatusBarPanels.ApplicationStatus)
				If curPanel Is Nothing Then
					Return CGUIEventData.eResult.UpdateFailed
				End If

				' -We need a state according to ApplicationStatusStates
				curPanel.SetState(CInt(NodeStateToApplicationState(Me.m_NavigationRootNode.State)))

		End Select
	End Function

	''' <summary>
	''' Raises a RequestCommunicationStates event when the connection panel crosses between
	''' Connected and any other state, and on every CommunicationInProgress state change.
	''' m_ValidConnected stores the last Connected test. Connecting to Connected raises and sets the
	''' flag, Connected to Connected does nothing, and Connected to Disconnecting raises and clears
	''' it.
	''' </summary>
	Private Sub ChangedGUIPanel(ByVal aPanel As CPanel)
		Dim boolChanged As Boolean
		Dim evData As CStatusBarEventData = New CStatusBarEventData(CGUIEventData.eId.RequestCommunicationStates, aPanel)

		Select Case aPanel.PanelType

			Case StatusBarPanels.Connection
				' And binds tighter than Or, so this reads (not flag and connected) or (flag and
				' not connected), an exclusive-or of the stored flag and the new Connected test.
				If (Not Me.m_ValidConnected) And (aPanel.State = ConnectionStates.Connected) Or _
				   (Me.m_ValidConnected) And (aPanel.State <> ConnectionStates.Connected) _
				Then
					Me.m_ValidConnected = (aPanel.State = ConnectionStates.Connected)
					boolChanged = True
				End If

			Case StatusBarPanels.CommunicationInProgress
				boolChanged = True
		End Select

		If boolChanged Then
			Me.ChangedGUI(evData, Me)
		End If
	End Sub

	' Retrieves the dictionary texts for the given keys and stores them by key.
	Private Shared Function GetDictionaryTexts(ByVal aGUIDataServer As IGUIDataServer, ByVal aKeys() As String) As Hashtable
		' Fetches all values in one server call and pairs them with the keys by position, so the
		' returned array must be at least as long as aKeys. A duplicate key would make
		' Hashtable.Add throw ArgumentException.
		Dim texts As Hashtable
		Dim values() As String = aGUIDataServer.GetDictionaryTexts("STRING", aKeys)
		texts = New Hashtable

		Dim i As Integer
		For i = 0 To aKeys.Length - 1
			texts.Add(aKeys(i), values(i))
		Next
		Return texts
	End Function

    ' Gets all relevant information from the ViewInterface and stores it in the
    ' corresponding variables within this class.
    Friend Shared Sub GetStatusBarData(ByVal aGUIDataServer As IGUIDataServer, ByVal aStatusBar As IGUIStatusBar)
        ' Loads every dictionary text in one request, then each per-panel method writes its part
        ' into the configured states of aStatusBar's panels. This shared method fills the passed
        ' IGUIStatusBar, not the live control. The configure and update events copy configured
        ' states of such a status bar into the live panels via UpdatePanel. The Progress panel
        ' receives no texts.
        Dim keys() As String = New String() {"GuiSbCnsStateToolTip", _
                                              "GuiSbCnsNoneTxt", _
                                              "GuiSbCnsNoneToolTip", _
                                              "GuiSbCnsConnectingTxt", _
                                              "GuiSbCnsConnectingToolTip", _
                                              "GuiSbCnsValidConnectedTxt", _
                                              "GuiSbCnsValidConnectedToolTip", _
                                              "GuiSbCnsDisturbedTxt", _
                                              "GuiSbCnsDisturbedToolTip", _
                                              "GuiSbCnsDisconnectingTxt", _
                                              "GuiSbCnsDisconnectingToolTip", _
                                              "GuiSbCnsDisconnectedTxt", _
                                              "GuiSbCnsDisconnectedToolTip", _
                                              "GuiSbCnsCommunicationSetTxt", _
                                              "GuiSbCnsCommunicationSetToolTip", _
                                              "GuiSbCipsStateToolTip", _
                                              "GuiSbCipsInProgressToolTip", _
                                              "GuiSbDssStateToolTip", _
                                              "GuiSbDssNoneTxt", _
                                              "GuiSbDssNoneToolTip", _
                                              "GuiSbDssInitialTxt", _
                                              "GuiSbDssInitialToolTip", _
                                              "GuiSbDssInitialLockedTxt", _
                                              "GuiSbDssInitialLockedToolTip", _
                                              "GuiSbDssDatasetTxt", _
                                              "GuiSbDssDatasetToolTip", _
                                              "GuiSbDssDatasetLockedTxt", _
                                              "GuiSbDssDatasetLockedToolTip", _
                                              "GuiSbDssDeviceTxt", _
                                              "GuiSbDssDeviceToolTip", _
                                              "GuiSbDssDeviceLockedTxt", _
                                              "GuiSbDssDeviceLockedToolTip", _
                                              "GuiSbDssDatasetDeviceTxt", _
                                              "GuiSbDssDatasetDeviceToolTip", _
                                              "GuiSbDssDatasetLockedDeviceTxt", _
                                              "GuiSbDssDatasetLockedDeviceToolTip", _
                                              "GuiSbDssDatasetDeviceLockedTxt", _
                                              "GuiSbDssDatasetDeviceLockedToolTip", _
                                              "GuiSbDssDatasetLockedDeviceLockedTxt", _
                                              "GuiSbDssDatasetLockedDeviceLockedToolTip", _
                                              "GuiSbIdsStateToolTip", _
                                              "GuiSbIdsNoneTxt", _
                                              "GuiSbIdsNoneToolTip", _
                                              "GuiSbIdsInitialTxt", _
                                              "GuiSbIdsInitialToolTip", _
                                              "GuiSbIdsAllDataLoadedTxt", _
                                              "GuiSbIdsAllDataLoadedToolTip", _
                                              "GuiSbIdsValidModifiedTxt", _
                                              "GuiSbIdsValidModifiedToolTip", _
                                              "GuiSbIdsInvalidModifiedTxt", _
                                              "GuiSbIdsInvalidModifiedToolTip", _
                                              "GuiSbAsStateToolTip", _
                                              "GuiSbAsUnchangedToolTip", _
                                              "GuiSbAsModifiedToolTip", _
                                              "GuiSbAsInvalidToolTip", _
                                              "GuiSbAsInsecureToolTip", _
                                              "GuiSbDmsStateToolTip", _
                                              "GuiSbDmsDirectModeActiveToolTip", _
                                              "GuiSbDdStateToolTip", _
                                              "GuiSbDdNoneToolTip", _
                                              "GuiSbDdFailureToolTip", _
                                              "GuiSbDdFuncCheckToolTip", _
                                              "GuiSbDdOffSpecToolTip", _
                                              "GuiSbDdMaintenanceToolTip", _
                                              "GuiSbDdValidToolTip", _
                                              "GuiSbDdInactiveToolTip", _
                                              "GuiSbUsrStateToolTip", _
                                              "GuiSbUsrObserverTxt", _
                                              "GuiSbUsrOperatorTxt", _
                                              "GuiSbUsrMaintenanceTxt", _
                                              "GuiSbUsrPlanningEngineerTxt", _
                                              "GuiSbUsrAdministratorTxt", _
                                              "GuiSbUsrOEMTxt"}


		' Every key the per-panel methods read must be in this list, because they look texts up
		' only in this table.
		Dim queryResult As Hashtable = GetDictionaryTexts(aGUIDataServer, keys)

		'- Retrieve the data from the given GUI Data Server.
		'- Assign this data in the status bar
        '
        ' get status bar control data for all panels
        '
		GetStatusBarConnectionData(queryResult, aStatusBar)
		GetStatusBarCommunicationInProgressData(queryResult, aStatusBar)
        GetStatusBarDataSourceData(queryResult, aStatusBar)
        GetStatusBarInstanceDataSet(queryResult, aStatusBar)
		GetStatusBarApplicationStatus(queryResult, aStatusBar)
		GetStatusBarDirectMode(queryResult, aStatusBar)
        GetStatusBarDeviceDiagnosis(queryResult, aStatusBar)
        GetStatusBarUserRoleData(queryResult, aStatusBar)
    End Sub

	''' <summary>
	''' Sets text and tooltip for each connection state. Each tooltip is the header text, a colon
	''' and a line break, then the state's own tooltip: header H and tooltip T give H + ":" +
	''' newline + T. inConnectMask and Connecting share the Connecting texts, and
	''' InCommunicationMask and DisconnectedMask share the Disturbed texts.
	''' </summary>
	Private Shared Sub GetStatusBarConnectionData(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the connection panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbCnsStateToolTip")) + sectionHeaderPostfix

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.Connection), CPanel)
		If aPanel Is Nothing Then Exit Sub

		' Each lookup by state value has to find the state added in InitializeConnectionPanel; the
		' assignments below assume a state is returned.
		aState = aPanel.ConfiguredStates(ConnectionStates.None)
		aState.Text = CStr(aTexts.Item("GuiSbCnsNoneTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsNoneToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.inConnectMask)
		aState.Text = CStr(aTexts.Item("GuiSbCnsConnectingTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsConnectingToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.Connecting)
		aState.Text = CStr(aTexts.Item("GuiSbCnsConnectingTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsConnectingToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.Connected)
		aState.Text = CStr(aTexts.Item("GuiSbCnsValidConnectedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsValidConnectedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.InCommunicationMask)
		aState.Text = CStr(aTexts.Item("GuiSbCnsDisturbedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsDisturbedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.Disconnecting)
		aState.Text = CStr(aTexts.Item("GuiSbCnsDisconnectingTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsDisconnectingToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.Disconnected)
		aState.Text = CStr(aTexts.Item("GuiSbCnsDisconnectedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsDisconnectedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.DisconnectedMask)
		aState.Text = CStr(aTexts.Item("GuiSbCnsDisturbedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsDisturbedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(ConnectionStates.CommunicationSet)
		aState.Text = CStr(aTexts.Item("GuiSbCnsCommunicationSetTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbCnsCommunicationSetToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText
	End Sub

	''' <summary>
	''' Sets tooltips only, so the texts stay as initialized. None gets the bare header without
	''' colon or line break, and InProgress gets header, colon, line break and its own tooltip.
	''' </summary>
	Private Shared Sub GetStatusBarCommunicationInProgressData(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the communication in progress panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		' Unlike the connection panel, the postfix is not part of the header here, so None can use
		' the header alone.
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbCipsStateToolTip"))

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.CommunicationInProgress), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(CommunicationInProgressStates.None)
		toolTipText = stateHeaderToolTipText
		aState.ToolTipText = toolTipText
		aState = aPanel.ConfiguredStates(CommunicationInProgressStates.InProgress)
		toolTipText = CStr(aTexts.Item("GuiSbCipsInProgressToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText
	End Sub

	''' <summary>
	''' Sets text and a header-prefixed tooltip for every data source state; the locked variants
	''' read the keys containing Locked, for example DatasetDeviceLockedByBatch reads
	''' GuiSbDssDatasetDeviceLockedTxt.
	''' </summary>
	Private Shared Sub GetStatusBarDataSourceData(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Get the data source data
		'- Display all state and tooltips in the datasource panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbDssStateToolTip")) + sectionHeaderPostfix

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.DataSource), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(DataSourceStates.None)
		aState.Text = CStr(aTexts.Item("GuiSbDssNoneTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssNoneToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.Initial)
		aState.Text = CStr(aTexts.Item("GuiSbDssInitialTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssInitialToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.InitialLockedByBatch)
		aState.Text = CStr(aTexts.Item("GuiSbDssInitialLockedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssInitialLockedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.Dataset)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DatasetLockedByBatch)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetLockedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetLockedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.Device)
		aState.Text = CStr(aTexts.Item("GuiSbDssDeviceTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDeviceToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DeviceLockedByBatch)
		aState.Text = CStr(aTexts.Item("GuiSbDssDeviceLockedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDeviceLockedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DatasetDevice)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetDeviceTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetDeviceToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DatasetLockedDevice)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetLockedDeviceTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetLockedDeviceToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DatasetDeviceLockedByBatch)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetDeviceLockedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetDeviceLockedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(DataSourceStates.DatasetLockedDeviceLockedByBatch)
		aState.Text = CStr(aTexts.Item("GuiSbDssDatasetLockedDeviceLockedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbDssDatasetLockedDeviceLockedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText
	End Sub

	''' <summary>
	''' Same pattern for the instance data set states: text plus header-prefixed tooltip for each.
	''' </summary>
	Private Shared Sub GetStatusBarInstanceDataSet(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the instance panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbIdsStateToolTip")) + sectionHeaderPostfix


		aPanel = CType(aStatusBar.Panel(StatusBarPanels.InstanceDataSet), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(InstanceDataSetStates.None)
		aState.Text = CStr(aTexts.Item("GuiSbIdsNoneTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbIdsNoneToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(InstanceDataSetStates.Initial)
		aState.Text = CStr(aTexts.Item("GuiSbIdsInitialTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbIdsInitialToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(InstanceDataSetStates.AllDataLoaded)
		aState.Text = CStr(aTexts.Item("GuiSbIdsAllDataLoadedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbIdsAllDataLoadedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(InstanceDataSetStates.ValidModified)
		aState.Text = CStr(aTexts.Item("GuiSbIdsValidModifiedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbIdsValidModifiedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText

		aState = aPanel.ConfiguredStates(InstanceDataSetStates.InvalidModified)
		aState.Text = CStr(aTexts.Item("GuiSbIdsInvalidModifiedTxt"))
		toolTipText = CStr(aTexts.Item("GuiSbIdsInvalidModifiedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + toolTipText
	End Sub

	''' <summary>
	''' Sets tooltips only. None gets the bare header, and the other states get header, colon, line
	''' break and their own tooltip.
	''' </summary>
	Private Shared Sub GetStatusBarApplicationStatus(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the application status panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbAsStateToolTip"))

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.ApplicationStatus), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(ApplicationStatusStates.None)
		toolTipText = stateHeaderToolTipText
		aState.ToolTipText = toolTipText

		aState = aPanel.ConfiguredStates(ApplicationStatusStates.UnChanged)
		toolTipText = CStr(aTexts.Item("GuiSbAsUnchangedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(ApplicationStatusStates.Modified)
		toolTipText = CStr(aTexts.Item("GuiSbAsModifiedToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(ApplicationStatusStates.Invalid)
		toolTipText = CStr(aTexts.Item("GuiSbAsInvalidToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(ApplicationStatusStates.Insecure)
		toolTipText = CStr(aTexts.Item("GuiSbAsInsecureToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText
	End Sub

	''' <summary>
	''' Same split as the application status panel: None gets the bare header, and DirectModeActive
	''' gets the header with colon, line break and its own tooltip.
	''' </summary>
	Private Shared Sub GetStatusBarDirectMode(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the direct mode panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbDmsStateToolTip"))

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.DirectMode), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(DirectModeStates.None)
		toolTipText = stateHeaderToolTipText
		aState.ToolTipText = toolTipText

		aState = aPanel.ConfiguredStates(DirectModeStates.DirectModeActive)
		toolTipText = CStr(aTexts.Item("GuiSbDmsDirectModeActiveToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText
	End Sub

	''' <summary>
	''' Sets tooltips only; unlike the application status panel, None also gets header, colon, line
	''' break and its own tooltip.
	''' </summary>
	Private Shared Sub GetStatusBarDeviceDiagnosis(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the device diagnosis panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbDdStateToolTip"))

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.DeviceDiagnosis), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.None)
		toolTipText = CStr(aTexts.Item("GuiSbDdNoneToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.Failure)
		toolTipText = CStr(aTexts.Item("GuiSbDdFailureToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.FunctionCheck)
		toolTipText = CStr(aTexts.Item("GuiSbDdFuncCheckToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.OffSpec)
		toolTipText = CStr(aTexts.Item("GuiSbDdOffSpecToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.Maintenance)
		toolTipText = CStr(aTexts.Item("GuiSbDdMaintenanceToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.Valid)
		toolTipText = CStr(aTexts.Item("GuiSbDdValidToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText

		aState = aPanel.ConfiguredStates(DeviceDiagnosisStates.Inactive)
		toolTipText = CStr(aTexts.Item("GuiSbDdInactiveToolTip"))
		aState.ToolTipText = stateHeaderToolTipText + sectionHeaderPostfix + toolTipText
	End Sub

	''' <summary>
	''' Sets each role's text. The tooltip is the same bare header for every role, without colon or
	''' line break, because no per-role tooltip keys are loaded.
	''' </summary>
	Private Shared Sub GetStatusBarUserRoleData(ByVal aTexts As Hashtable, ByVal aStatusBar As IGUIStatusBar)
		Dim aState As CState
		Dim toolTipText As String
		Dim sectionHeaderPostfix As String
		Dim stateHeaderToolTipText As String
		Dim aPanel As CPanel

		'- Display all state and tooltips in the user role panel
		sectionHeaderPostfix = ":" + System.Environment.NewLine
		stateHeaderToolTipText = CStr(aTexts.Item("GuiSbUsrStateToolTip"))

		aPanel = CType(aStatusBar.Panel(StatusBarPanels.UserRole), CPanel)
		If aPanel Is Nothing Then Exit Sub

		aState = aPanel.ConfiguredStates(UserRoleStates.Observer)
		aState.Text = CStr(aTexts.Item("GuiSbUsrObserverTxt"))
		aState.ToolTipText = stateHeaderToolTipText

		aState = aPanel.ConfiguredStates(UserRoleStates.Operator)
		aState.Text = CStr(aTexts.Item("GuiSbUsrOperatorTxt"))
		aState.ToolTipText = stateHeaderToolTipText

		aState = aPanel.ConfiguredStates(UserRoleStates.Maintenance)
		aState.Text = CStr(aTexts.Item("GuiSbUsrMaintenanceTxt"))
		aState.ToolTipText = stateHeaderToolTipText

		aState = aPanel.ConfiguredStates(UserRoleStates.PlanningEngineer)
		aState.Text = CStr(aTexts.Item("GuiSbUsrPlanningEngineerTxt"))
		aState.ToolTipText = stateHeaderToolTipText

		aState = aPanel.ConfiguredStates(UserRoleStates.Administrator)
		aState.Text = CStr(aTexts.Item("GuiSbUsrAdministratorTxt"))
		aState.ToolTipText = stateHeaderToolTipText

		aState = aPanel.ConfiguredStates(UserRoleStates.OEM)
		aState.Text = CStr(aTexts.Item("GuiSbUsrOEMTxt"))
		aState.ToolTipText = stateHeaderToolTipText
	End Sub

    ''' <summary>
    ''' Keeps the user control exactly as tall as the inner status bar, resetting any other height
    ''' on each layout pass. The Nothing check covers layout passes before PostInitializeComponent
    ''' has created m_Statusbar.
    ''' </summary>
    Private Sub CStatusBar_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        If Me.m_Statusbar Is Nothing Then Exit Sub

        Dim aControl As Control = CType(sender, System.Windows.Forms.Control)

        ' The control takes the height of the status bar.
        If (aControl.Height <> Me.m_Statusbar.Height) Then
            aControl.Height = Me.m_Statusbar.Height
        End If
    End Sub

	Private Sub CStatusBar_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
		' Copies the font to the inner bar and recomputes the height, since
		' ValidateStatusBarHeight uses the font height.
		Dim aStatusbar As CStatusBar = DirectCast(sender, CStatusBar)
		Me.m_Statusbar.Font = aStatusbar.Font

		ValidateStatusBarHeight(Me.m_Statusbar)
	End Sub

	Private Sub CStatusBar_ShowToolTipsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ShowToolTipsChanged
		Dim aStatusbar As CStatusBar = DirectCast(sender, CStatusBar)

		' Turns the tooltip component on or off and rewrites every panel's tooltip, which becomes
		' empty while tooltips are off; m_Statusbar.Panels is indexed by enum value here.
		Me.ToolTip1.Active = aStatusbar.ShowToolTips
		Dim aPanelType As StatusBarPanels
		For Each aPanelType In [Enum].GetValues(GetType(StatusBarPanels))
			Me.m_Statusbar.Panels(aPanelType).ToolTipText = Me.GetPanelToolTipText(Me.Panels(aPanelType), Me.ToolTip1.Active)
		Next
	End Sub

	Private Sub CStatusBar_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
		' Keeps the inner bar's background in step with this control's BackColor, including colors
		' set through the BACKCOLOR configuration entry.
		Me.m_Statusbar.BackColor = Me.BackColor
	End Sub

	Private Sub CStatusBar_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
		' Sends a trace-severity event with an empty message and the current method through
		' ChangedGUI.
		Me.ChangedGUI(New CGUIControlEventData("", System.Reflection.MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Trace), Me)
	End Sub

	''' <summary>
	''' Hidden text becomes an empty string, so the WinForms panel shows nothing and
	''' DeterminePanelBounds measures no text width for it.
	''' </summary>
	Private Function GetPanelText(ByVal aPanel As CPanel, ByVal aVisible As Boolean) As String
		If aVisible Then
			Return aPanel.Text
		End If

		Return ""
	End Function

	''' <summary>
	''' With tooltips inactive each WinForms panel gets an empty tooltip, so no stale text remains.
	''' </summary>
	Private Function GetPanelToolTipText(ByVal aPanel As CPanel, ByVal aVisible As Boolean) As String
		If aVisible Then Return aPanel.ToolTipText
		Return ""
    End Function


    ''' <summary>
    ''' Mirrors a single changed CPanel property onto the WinForms panel at position
    ''' CInt(PanelType).
    ''' </summary>
    Private Sub m_Panels_PanelPropertyChanged(ByVal aPanel As CPanel, ByVal aPropertyChanged As CPanel.PanelChangedEvents) Handles m_Panels.PanelPropertyChanged
		Dim iPanel As Integer = CInt(aPanel.PanelType)
		Dim aStatusBarPanel As StatusBarPanel = m_Statusbar.Panels(iPanel)

		'- Update the specified property at the panel.
		Select Case aPropertyChanged
			Case CPanel.PanelChangedEvents.IconChanged
				aStatusBarPanel.Icon = aPanel.Icon

			Case CPanel.PanelChangedEvents.TextChanged, CPanel.PanelChangedEvents.TextVisibleChanged
				' A text change always results in a text visible change
				aStatusBarPanel.Text = Me.GetPanelText(aPanel, aPanel.TextVisible)
				' MinWidth is copied again only on a visibility change, not on a plain text
				' change.
				If aPropertyChanged = CPanel.PanelChangedEvents.TextVisibleChanged Then
					aStatusBarPanel.MinWidth = aPanel.MinWidth
				End If

			Case CPanel.PanelChangedEvents.ToolTipTextChanged
				aStatusBarPanel.ToolTipText = Me.GetPanelToolTipText(aPanel, Me.ToolTip1.Active)

			Case CPanel.PanelChangedEvents.MinWidthChanged
				' Create StatusBarPanel from CPanel
				aStatusBarPanel.MinWidth = aPanel.MinWidth

		End Select
	End Sub

	' Handles panel objects' StateChanged events. Get's called when the
    ' state of a panel is changed programmatically
    Private Sub m_Panels_StateChanged(ByVal aPanel As CPanel) Handles m_Panels.StateChanged
        ' Copies icon, text, tooltip and minimum width of the new state onto the WinForms panel at
        ' position PanelType, then handles side effects per panel. CommunicationInProgress runs
        ' the icon timer and raises a communication-state request. Progress sets ProgressBar1's
        ' visibility. Connection raises the request when its Connected status flips.
        Dim iPanel As Integer = aPanel.PanelType
		Dim aStatusBarPanel As StatusBarPanel = CType(Me.m_Statusbar.Panels(iPanel), StatusBarPanel)

		' Create StatusBarPanel from new state of CPanel
		aStatusBarPanel.Icon = aPanel.Icon
		aStatusBarPanel.Text = Me.GetPanelText(aPanel, aPanel.TextVisible)
		aStatusBarPanel.ToolTipText = Me.GetPanelToolTipText(aPanel, Me.ToolTip1.Active)
		aStatusBarPanel.MinWidth = aPanel.MinWidth

        Select Case aPanel.PanelType
            Case StatusBarPanels.CommunicationInProgress
				' Start the timer to be able to rotate the icon
				If aPanel.State = CommunicationInProgressStates.InProgress Then
					' The timer runs only while InProgress; any other state stops it, so the icon
					' stops changing once communication ends.
					Me.m_TimerIcon.Start()
				Else
					Me.m_TimerIcon.Stop()
				End If

				' Notification needed for connection state
				Me.ChangedGUIPanel(aPanel)

            Case StatusBarPanels.Progress
                ' The progress bar itself has already been updated via UpdateGUI.
                If aPanel.State = ProgressStates.InProgress Then
                    Me.ProgressBar1.Visible = True
                Else
                    Me.ProgressBar1.Visible = False
                End If

			Case StatusBarPanels.Connection
				'- Notification needed for communication in progress state
				Me.ChangedGUIPanel(aPanel)

		End Select
	End Sub

	' Get called by the interval timer. Retrieves the connect icon to be used.
    Private Sub m_TimerIcon_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TimerIcon.Tick
		' Stops the timer when the inner status bar or its panels are gone, so a tick after
		' disposal does nothing. Otherwise the position of the communication-in-progress WinForms
		' panel serves as the index into Panels, relying on both collections sharing positions,
		' and ChangeAnimatedIcon is called on that CPanel.
		If Me.m_Statusbar Is Nothing Then
			' It happens that our timer did not stop when the statusbar
			' got disposed. Stop it here.
			Me.m_TimerIcon.Stop()
			Return
		ElseIf Me.m_Statusbar.Panels Is Nothing Then
			' It happens that our timer did not stop when the statusbar
			' got disposed. Stop it here.
			Me.m_TimerIcon.Stop()
			Return
		ElseIf Me.m_Statusbar.Panels.Count = 0 Then
			' It happens that our timer did not stop when the statusbar
			' got disposed. Stop it here.
			Me.m_TimerIcon.Stop()
			Return
		End If

		Dim curPanel As CPanel
        Dim idx As Integer = Me.m_Statusbar.Panels.IndexOf(Me.m_PnlCommunicationInProgress)
        curPanel = Me.Panels(idx)
        curPanel.ChangeAnimatedIcon()
	End Sub

	Private Sub m_PnlCommunicationInProgress_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlCommunicationInProgress.Disposed

	End Sub

	Private Sub m_PnlConnection_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlConnection.Disposed

	End Sub

	Private Sub m_PnlDataSource_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlDataSource.Disposed

	End Sub

	Private Sub m_PnlDeviceDiagnosis_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlDeviceDiagnosis.Disposed

	End Sub

	Private Sub m_PnlDirectMode_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlDirectMode.Disposed

	End Sub

	Private Sub m_PnlInstanceDataSet_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlInstanceDataSet.Disposed

	End Sub

	Private Sub m_PnlApplicationStatus_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlApplicationStatus.Disposed

	End Sub

	Private Sub m_PnlProgress_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlProgress.Disposed

	End Sub

	Private Sub m_PnlUserRole_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PnlUserRole.Disposed

	End Sub

	''' <summary>
	''' Places ProgressBar1 over the progress panel's client area, shrunk by one pixel on each side
	''' when visual styles are on. If the width comes out under 100 pixels, the bar is set to 100
	''' pixels at the right end of the status bar, or to the full width when the status bar is
	''' narrower. A bar 600 wide with width 0 gives Left 500 and Width 100; a bar 80 wide gives Left
	''' 0 and Width 80.
	''' </summary>
	Private Sub m_Statusbar_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles m_Statusbar.Layout
		' This layout event is raised when a status bar panel is clicked for example.
		Dim aRectangle As Rectangle = m_Statusbar.GetPanelClientRectangle(m_PnlProgress)
		If m_Statusbar.VisualStyles Then
			aRectangle = Drawing.Rectangle.Inflate(aRectangle, -1, -1)
		End If
		' Bounds are assigned only when they differ, which avoids an extra resize on each layout
		' pass.
		If Not ProgressBar1.Bounds.Equals(aRectangle) Then
			ProgressBar1.Bounds = aRectangle
		End If

		' PATCH: Sometimes the progress bar's with is 0.
		If (Me.ProgressBar1.Width < 100) Then
			' Move the progress bar under (right to) the color panel
			If (Me.m_Statusbar.Width > 100) Then
				Me.ProgressBar1.Left = Me.m_Statusbar.Width - 100
				Me.ProgressBar1.Width = 100
			Else
				Me.ProgressBar1.Left = 0
				Me.ProgressBar1.Width = Me.m_Statusbar.Width
			End If
		End If
	End Sub

	''' <summary>
	''' Last Connected test of the connection panel; ChangedGUIPanel raises a request only when this
	''' flips.
	''' </summary>
	Private m_ValidConnected As Boolean
	''' <summary>
	''' Image registry filled by the panel initializers and read by GetIcon.
	''' </summary>
	Private m_Images As CImageCollection = New CImageCollection
	''' <summary>
	''' True by default, so widths are measured with WinForms Contents autosize until
	''' INIT_PANELS_AUTOSIZED sets it to False.
	''' </summary>
	Private m_InitPanelsAutoSized As Boolean = True
	''' <summary>
	''' Set by CommunicationSetChanged; while True, a reported Disconnected is shown as
	''' CommunicationSet.
	''' </summary>
	Private m_CommunicationIsSet As Boolean = False
	''' <summary>
	''' Root of the navigation tree from NavigationTreeCreated; NavigationUpdateNodeStates reads its
	''' State and fails while this is Nothing.
	''' </summary>
	Private m_NavigationRootNode As IGUINavigationNode = Nothing
	Private m_Disposed As Boolean = False
End Class


End Namespace
