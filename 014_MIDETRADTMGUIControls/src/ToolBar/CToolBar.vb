' Hosts a Windows Forms toolbar inside a mediator colleague control and keeps it in step with a
' parallel collection of CToolBarButton objects. When an entry is added, inserted, changed or
' removed in m_ToolBarButtons, the collection event handlers make the same change on ToolBar1.
' Button clicks and drop-down menu picks become mediator events or communication requests.
' Incoming mediator events (lock, disable, communication state, selected navigation node, function
' change) recompute which buttons and menu entries are enabled. On ToolBarButtonsCreated the
' control takes the mirror, applies configuration entries, then loads localized tooltips, menu
' texts, help entries and the online label, while the last drop-down button, the selected node,
' the text table and the refresh interval are the state these paths share.
Imports System.Runtime.InteropServices
Imports System.IO
Imports MIDETRA.DTM.Global.Tracing

Namespace ToolBar
Partial Public Class CToolBar
    Inherits CCommonGUIColleague

#Region "Enums"
    ''' <summary>
    ''' Values 0, 1 and 2 equal the Index of the three entries in the read and write drop-down
    ''' menus, so GetGuiCommunicationRequestByMenuItem compares a picked item's Index with them
    ''' directly.
    ''' </summary>
    Private Enum ParameterSubset

        AllParameter
        NodeParameter
        NodeAndChildParameter

    End Enum

    ''' <summary>
    ''' Values 0 and 1 are positions in the print drop-down menu; NodeAndChildParameter (1) is also
    ''' reused as the default menu index for read and write buttons in push-button mode.
    ''' </summary>
    Private Enum PrintDropDownMenuItems

        NodeParameter
        NodeAndChildParameter

    End Enum
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Declared WithEvents so that ButtonAdded, ButtonInserted, ButtonChanged and ButtonRemoved
    ''' drive the handlers that copy every change onto ToolBar1. Positions in this collection must
    ''' match positions in ToolBar1.Buttons, because clicks are mapped back by index.
    ''' </summary>
    Private WithEvents m_ToolBarButtons As New CToolBarButtonCollection

    ''' <summary>
    ''' True for major version 6 and above, and for 5.x with minor 1 or higher; for example 5.1 and
    ''' 6.0 give True, while 5.0 gives False. OnPaintBackground uses it to choose between base
    ''' painting and invalidating ToolBar1.
    ''' </summary>
    Private m_IsWinXpOrGreater As Boolean = (Environment.OSVersion.Version.Major >= 6 OrElse _
                                             (Environment.OSVersion.Version.Major >= 5 AndAlso _
                                              Environment.OSVersion.Version.Minor >= 1))

    ''' <summary>
    ''' Lock, disable and communication flags are cached from mediator events so that any later
    ''' event can recompute button states with the full current set of flags.
    ''' </summary>
    Private m_Locked As Boolean
    Private m_Disabled As Boolean
    Private m_CommunicationIsSet As Boolean

    ''' <summary>
    ''' Button whose drop-down menu was last opened or triggered. Every menu item shares
    ''' DropDownMenu_Click, which uses this field to tell which button a clicked item belongs to.
    ''' </summary>
    Private m_CurrDropDownButton As CToolBarButton
    ''' <summary>
    ''' Node last reported by NavigationNodeChangedWithLastDetailedViewType; while it is Nothing,
    ''' SetToolBarButtonsEnableState returns without changing any state.
    ''' </summary>
    Private m_SelTreeNode As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode

    Private m_UserLevel As Integer

    ''' <summary>
    ''' Pairs of help name and file path
    ''' </summary>
    ''' <remarks></remarks>
    Private m_HelpNameFilePairs As New Hashtable

    ''' <summary>
    ''' Maps dictionary keys such as "GuiTbReadParameterToolTip" to localized texts. It is rebuilt
    ''' by each GetDictionaryText call and read again when the cyclic refresh tooltip toggles and
    ''' for help messages.
    ''' </summary>
    Private m_DictLangTexts As New Hashtable
    ''' <summary>
    ''' Set from IGNORE_DISABLING; when True, GuiDisabled and GuiEnabled events leave m_Disabled
    ''' unchanged.
    ''' </summary>
    Private m_IgnoreDisabling As Boolean

    ''' <summary>
    ''' Set from SHOW_GUI_MODE; together with online mode it decides whether lblOnline is laid out
    ''' and shown.
    ''' </summary>
    Private m_bShowGuiMode As Boolean = False

    Private m_OnlineBackColor As Color = Color.Transparent
    ''' <summary>
    ''' When True in online mode, a read or write button whose direct-children check fails becomes a
    ''' push button that triggers its default menu entry instead of opening the menu.
    ''' </summary>
    Private m_OnlineReadWriteNoChildsNoDropDown As Boolean = False

    Private m_GUIMirror As [Interface].Remoting.IGUIMirror

    ''' <summary>
    ''' Taken from the ToolBarButtonsCreated event; the print button can only be enabled while this
    ''' is True.
    ''' </summary>
    Private m_DtmFunctionPrintable As Boolean

    Private m_bOnlineMode As Boolean

    ''' <summary>
    ''' Current cyclic refresh interval. It is replaced by the configured default (or first)
    ''' duration and by any picked menu entry, shown in the tooltip, and returned in milliseconds by
    ''' GetCyclicRefreshInterval.
    ''' </summary>
    Private m_CyclicRefreshSecDefault As Double = 2 'seconds

    '<summary>
    'Is set to true by the Dispose(disposing As Boolean) method
    '</summary>
    Private m_Disposed As Boolean = False
#End Region 'Declarations

#Region "CToolBar"
    Public Sub New()

        MyBase.New()

        Me.InitializeComponent()
        ' Runs after InitializeComponent because the ButtonAdded handler adds each new button to
        ' ToolBar1 and its ImageList.
        Me.PostInitializeComponent()

    End Sub

#End Region 'CToolBar

#Region "Properties"
    ''' <summary>
    ''' Exposes the live collection; changes made through it reach ToolBar1 through the collection
    ''' event handlers.
    ''' </summary>
    Public ReadOnly Property Buttons() As CToolBarButtonCollection
        Get
            Return m_ToolBarButtons
        End Get
    End Property

#End Region

#Region "Methods"
    Private Declare Function DestroyIcon Lib "user32.dll" Alias "DestroyIcon" (ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' Turns an image into a standalone Icon. The image is copied into a Bitmap, a native icon
    ''' handle is taken from it, and the Icon wrapping that handle is cloned into a new Icon. The
    ''' native handle is then released with DestroyIcon. Returns Nothing when no image is given.
    ''' </summary>
    Private Function GetIcon(ByVal aIconIndex As Integer, ByVal aImage As Image) As System.Drawing.Icon
        Dim bmIcon As Bitmap
        Dim hIcon As IntPtr
        Dim aicon As System.Drawing.Icon = Nothing

        If aImage Is Nothing Then
            Return Nothing
        End If

        bmIcon = New Bitmap(aImage)
        hIcon = bmIcon.GetHicon()
        Dim iIcon As Icon = Icon.FromHandle(hIcon)
        If iIcon IsNot Nothing Then
            ' The clone is made before DestroyIcon because an Icon from FromHandle does not own
            ' its handle, so the returned icon must not depend on that handle once it is
            ' destroyed.
            aicon = New Icon(iIcon, iIcon.Size)
            DestroyIcon(iIcon.Handle)

        End If
        Return aicon
    End Function

    ''' <summary>
    ''' Builds the fixed set of buttons in display order; the order of the Add calls becomes each
    ''' button's Index and its position in ToolBar1. Each button is added before its properties are
    ''' set, so the system button starts from defaults and later settings reach it through the
    ''' ButtonChanged handler. Keys are the ToolBarButtons enum names, which configuration,
    ''' dictionary keys and click handling all look up.
    ''' </summary>
    Private Sub PostInitializeComponent()
#Region "Create ToolBarButtons"
        Dim cmBtnDropDown As ContextMenu
        Dim miSubMenuItem As MenuItem
        Dim toolBarButton As CToolBarButton
        Dim guiComps As New CComponents

        '******** Show Ident Area
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        ' The ident button takes image 1 and the navigation button image 0; the remaining buttons
        ' take images 2 to 7 in creation order.
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(1))
        toolBarButton.Key = ToolBarButtons.ShowIdentArea.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Show or hide identification area" ' "Identifikations Bereich zeigen/verstecken"

        '******** Show Navigation Area
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(0))
        toolBarButton.Key = ToolBarButtons.ShowNavigationArea.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Show or hide navigation area" ' "Show or hide navigation area"
        toolBarButton.Pushed = False

        '******** Separator
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.Separator
        toolBarButton.Key = ToolBarButtons.Separator1.ToString 'insert enum: ToolBarButtons

        '******** Read Parameter
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(2))
        toolBarButton.Key = ToolBarButtons.ReadParameter.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Read parameters" ' "Parameter lesen"
        toolBarButton.Enabled = False
        toolBarButton.Style = ToolBarButtonStyle.DropDownButton
        cmBtnDropDown = New ContextMenu
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Read all parameters") ' "Alle Parameter lesen")
        ' The explicit indices 0 to 2 match ParameterSubset, which maps a picked entry to a read
        ' request.
        miSubMenuItem.Index = 0
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Read parameters of displayed directoy") ' "Lese Parameter von freigeschaltetem Verzeichnis")
        miSubMenuItem.Index = 1
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Read parameters of displayed directoy and sub-directories") ' "Lese Parameter von freigeschaltetem Verzeihnis und Unterverzeichnissen")
        miSubMenuItem.Index = 2
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        toolBarButton.DropDownMenu = cmBtnDropDown

        '******** Write Parameters
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(3))
        toolBarButton.Key = ToolBarButtons.WriteParameter.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Write parameters" ' "Write parameters"
        toolBarButton.Enabled = False
        toolBarButton.Style = ToolBarButtonStyle.DropDownButton
        cmBtnDropDown = New ContextMenu
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Write all parameters") '"Alle Parameter schreiben")
        ' Same 0 to 2 layout as the read menu, mapped to write requests by
        ' GetGuiCommunicationRequestByMenuItem.
        miSubMenuItem.Index = 0
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Write parameters of displayed directoy") ' "Schreibe Parameter von freigeschaltetem Verzeichnis")
        miSubMenuItem.Index = 1
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Write parameters of displayed directoy and sub-directories") '"Schreibe Parameter von freigeschaltetem Verzeihnis und Unterverzeichnissen")
        miSubMenuItem.Index = 2
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        toolBarButton.DropDownMenu = cmBtnDropDown

        '******** Cyclic Refresh
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(4))
        toolBarButton.Key = ToolBarButtons.CyclicRefresh.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Cyclic refresh of parameters" 'Zyklische Aktualisierung"
        ' Created without a drop-down menu; CYCLIC_REFRESH_SECONDS may add one later, and the
        ' missing menu is what lets that configuration build it only once.
        toolBarButton.Enabled = False

        '******** Separator
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.Separator
        toolBarButton.Key = ToolBarButtons.Separator2.ToString 'insert enum: ToolBarButtons

        '******** Print Parameter
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.DropDownButton
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(5))
        toolBarButton.Key = ToolBarButtons.PrintParameter.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Print" 'Drucken"
        cmBtnDropDown = New ContextMenu
        ' Positions 0 and 1 of this menu are addressed through PrintDropDownMenuItems when
        ' enabling.
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Print parameters of displayed directoy") 'Drucke Parameter von freigeschaltetem Verzeichnis")
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        miSubMenuItem = cmBtnDropDown.MenuItems.Add("Print parameters of displayed directoy and sub-directories") 'Drucke Parameter von freigeschaltetem Verzeihnis und Unterverzeichnissen")
        AddHandler miSubMenuItem.Click, AddressOf DropDownMenu_Click
        toolBarButton.DropDownMenu = cmBtnDropDown
        ' Print starts enabled; SetToolBarButtonsEnableState narrows this once a node is selected.
        toolBarButton.Enabled = True

        '******** Separator
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.Separator
        toolBarButton.Key = ToolBarButtons.Separator3.ToString 'insert enum: ToolBarButtons

        '******** Change Language
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.DropDownButton
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(6))
        toolBarButton.Key = ToolBarButtons.ChangeLanguage.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Language" '"Ändere Sprache"
        ' Left empty and hidden. GetDictionaryText fills one entry per language id only if
        ' configuration has made the button visible.
        cmBtnDropDown = New ContextMenu
        toolBarButton.DropDownMenu = cmBtnDropDown
        toolBarButton.Enabled = False
        toolBarButton.Visible = False

        '******** Separator
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.Separator
        toolBarButton.Key = ToolBarButtons.Separator4.ToString 'insert enum: ToolBarButtons
        toolBarButton.Visible = False

        '******** Open Help
        toolBarButton = New CToolBarButton(m_ToolBarButtons)
        m_ToolBarButtons.Add(toolBarButton)
        toolBarButton.Style = ToolBarButtonStyle.PushButton
        toolBarButton.Icon = GetIcon(0, guiComps.ImageListToolBar.Images(7))
        toolBarButton.Key = ToolBarButtons.OpenHelp.ToString 'insert enum: ToolBarButtons
        toolBarButton.ToolTipText = "Help" ' "Open Help"
        ' An empty menu is attached even though the style is PushButton. GetDictionaryText fills
        ' it with help entries and switches to a drop-down only when there is more than one.
        cmBtnDropDown = New ContextMenu
        toolBarButton.DropDownMenu = cmBtnDropDown
        toolBarButton.Enabled = False

#End Region 'Create ToolBarButtons

    End Sub

    ''' <summary>
    ''' An empty text hides a button's tooltip while the real text stays on the CToolBarButton, so
    ''' it can be shown again later.
    ''' </summary>
    Private Function GetButtonToolTipText(ByVal aToolBarButton As CToolBarButton, ByVal aVisible As Boolean) As String
        If aVisible Then
            Return aToolBarButton.ToolTipText
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Update visibility of button tooltips.
    ''' </summary>
    Private Sub UpdateToolBarToolTipTextVisible()
        Dim sysToolBarButtons As System.Windows.Forms.ToolBar.ToolBarButtonCollection
        Dim sysToolBarButton As ToolBarButton
        Dim toolBarButton As CToolBarButton

        sysToolBarButtons = ToolBar1.Buttons

        ' Each button's Index selects its system counterpart; an index beyond the system list is
        ' skipped instead of raising.
        For Each toolBarButton In m_ToolBarButtons
            If toolBarButton.Index < sysToolBarButtons.Count Then
                sysToolBarButton = sysToolBarButtons.Item(toolBarButton.Index)
                sysToolBarButton.ToolTipText = GetButtonToolTipText(toolBarButton, ShowToolTips)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Puts a button's icon into the toolbar ImageList. The first image fixes the list's image
    ''' size, so later icons are redrawn at that size; for example, after a first 16x16 icon, a
    ''' 24x24 icon is added as 16x16. A button that already has an image index gets its image
    ''' replaced in place; one with index -1 gets a new slot at the end.
    ''' </summary>
    Private Sub SetToolBarButtonIcon(ByVal aToolBarButton As CToolBarButton, ByVal sysToolBar As System.Windows.Forms.ToolBar, ByVal sysToolBarButton As ToolBarButton)
        Dim sysIcon As System.Drawing.Icon
        Dim myImage As System.Drawing.Image

        If aToolBarButton.Icon Is Nothing = True Then
            Return
        End If
        If sysToolBar.ImageList Is Nothing = True Then
            sysToolBar.ImageList = New ImageList
        End If
        If sysToolBar.ImageList.Images.Count = 0 Then
            sysToolBar.ImageList.ImageSize = aToolBarButton.Icon.Size
        End If
        sysIcon = New System.Drawing.Icon(aToolBarButton.Icon, sysToolBar.ImageList.ImageSize)
        myImage = sysIcon.ToBitmap
        If (sysToolBarButton.ImageIndex >= 0) Then
            'Update Icon
            sysToolBar.ImageList.Images.Item(sysToolBarButton.ImageIndex) = myImage
        ElseIf (sysToolBarButton.ImageIndex = -1) Then
            'Create New Icon
            sysToolBarButton.ImageIndex = sysToolBar.ImageList.Images.Count
            ' The index assigned just above equals Images.Count before this Add, which is the slot
            ' the new image fills.
            sysToolBar.ImageList.Images.Add(myImage)
        End If
    End Sub
    ''' <summary>
    ''' Creates the system button from the current state of a CToolBarButton and stores it in
    ''' SystemToolBarButton. The ButtonChanged handler relies on that link to find the counterpart
    ''' for later changes.
    ''' </summary>
    Private Function CreateToolBarButton(ByVal aToolBarButton As CToolBarButton) As ToolBarButton
        Dim ret As New ToolBarButton
        ret.Enabled = aToolBarButton.Enabled
        ret.Pushed = aToolBarButton.Pushed
        ret.Style = aToolBarButton.Style
        ret.ToolTipText = GetButtonToolTipText(aToolBarButton, ShowToolTips)
        ret.Visible = aToolBarButton.Visible
        SetToolBarButtonIcon(aToolBarButton, ToolBar1, ret)
        ' A new button has no menu; Mono's setter refuses Nothing.
        If aToolBarButton.DropDownMenu IsNot Nothing Then ret.DropDownMenu = aToolBarButton.DropDownMenu
        ' Verknüpfung zwischen Button und ToolBarButton dauerhaft speichern
        aToolBarButton.SystemToolBarButton = ret

        Return ret
    End Function


    ''' <summary>
    ''' Tooltip key; for example, Key "ReadParameter" gives "GuiTbReadParameterToolTip". The cyclic
    ''' refresh button also uses "CyclicRefreshStop" as the key for its pushed tooltip.
    ''' </summary>
    Private Function ToolBarBtnDictKey(ByVal aToolBarBtnKey As String) As String
        Return "GuiTb" + aToolBarBtnKey + "ToolTip"

    End Function

    ''' <summary>
    ''' Drop-down text key; for example, ("ReadParameter", 2) gives "GuiTbReadParameter.DropDown2".
    ''' For the language button the index is a language id, not a menu position.
    ''' </summary>
    Private Function ToolBarBtnDropDownDictKey(ByVal aToolBarBtnKey As String, ByVal aIndex As Integer) As String
        Return "GuiTb" + aToolBarBtnKey + ".DropDown" + aIndex.ToString
    End Function


    ''' <summary>
    ''' Loads all localized texts in one server call and applies them. First a key list is built
    ''' from visible, non-separator buttons plus fixed message keys, and the server's answer is
    ''' paired with those keys by position into m_DictLangTexts. Tooltips, menu texts, the language
    ''' menu, the help menu and the online label are then set from it. Requires m_GUIMirror to be
    ''' set, since the language ids come from it.
    ''' </summary>
    Private Sub GetDictionaryText(ByVal aGUIDataServer As [Interface].Remoting.IGUIDataServer)
        If aGUIDataServer Is Nothing = True Then
            Return
        End If
        Dim i As Integer
        Dim j As Integer
        Dim keys As String()
        Dim langTexts As String()
        Dim toolBarButton As CToolBarButton
        Dim dictHelpMenuEntries As Hashtable
        Dim menuItem As MenuItem
        Dim entries As New ArrayList()
        Dim languageIds As Integer() = m_GUIMirror.LanguageIds

        For Each Button As CToolBarButton In m_ToolBarButtons
            ' Hidden buttons and separators get no keys, so their texts keep whatever they had
            ' before; visibility must be configured before this runs.
            If (Button.Style <> Windows.Forms.ToolBarButtonStyle.Separator) And (Button.Visible = True) Then
                Dim key As String = Button.Key
                entries.Add(ToolBarBtnDictKey(key))

                ' Handle cyclic refresh key in a special way as long as it is still
                ' identified by a boolean value, when it is toggled and two distinct
                ' tooltips are displayed.
                If key = ToolBarButtons.CyclicRefresh.ToString() Then
                    ' Add second tooltip label used when toggled in ON status.
                    entries.Add(ToolBarBtnDictKey(key & "Stop"))
                End If

                If Not Button.DropDownMenu Is Nothing Then
                    If Button.Key = ToolBarButtons.ChangeLanguage.ToString() Then
                        Dim li As Integer
                        ' Language menu keys use the id itself; for example, ids 3 and 9 yield
                        ' ".DropDown3" and ".DropDown9".
                        For li = 0 To languageIds.Length - 1 Step 1
                            entries.Add(ToolBarBtnDropDownDictKey(key, languageIds(li)))
                        Next li
                    ElseIf (Button.Key <> ToolBarButtons.OpenHelp.ToString()) And (Button.Key <> ToolBarButtons.CyclicRefresh.ToString()) Then
                        For j = 0 To Button.DropDownMenu.MenuItems.Count - 1
                            entries.Add(ToolBarBtnDropDownDictKey(key, j))
                        Next
                    End If
                End If
            End If
        Next

        ' Add online text
        entries.Add("GuiMsgPrivateDialogNotYetEnable")
        entries.Add("GuiOnlineDialog")
        entries.Add("GuiSbDssDeviceToolTip") 'last Index in array

        keys = DirectCast(entries.ToArray(GetType(String)), String())

        'evaluate, set text and resize all ToolBarButtons
        langTexts = aGUIDataServer.GetDictionaryTexts(String.Empty, keys)
        ' The returned array is read by position against keys, so it must hold one text per key in
        ' the same order. A Nothing answer is reported and leaves every existing text as it was.
        If (langTexts Is Nothing) Then
            ChangedGUI(New CGUIControlEventData("No language text defined", System.Reflection.MethodBase.GetCurrentMethod), Me)
            Return
        End If

        m_DictLangTexts.Clear()
        ' Hashtable.Add throws on a repeated key, so the key list must not contain duplicates,
        ' such as a language id listed twice.
        For i = 0 To keys.Length - 1 Step 1
            m_DictLangTexts.Add(keys(i), langTexts(i))
        Next i

        For Each toolBarButton In m_ToolBarButtons
            If (toolBarButton.Style <> Windows.Forms.ToolBarButtonStyle.Separator) And (toolBarButton.Visible = True) Then

                Dim key As String = toolBarButton.Key

                toolBarButton.ToolTipText = CStr(m_DictLangTexts.Item(ToolBarBtnDictKey(key)))

                If Not toolBarButton.DropDownMenu Is Nothing Then
                    ' Only the fixed menus (read, write and print) get their item texts, by
                    ' position, from the dictionary.
                    If (toolBarButton.Key <> ToolBarButtons.OpenHelp.ToString()) And (toolBarButton.Key <> ToolBarButtons.CyclicRefresh.ToString()) And (toolBarButton.Key <> ToolBarButtons.ChangeLanguage.ToString()) Then
                        For j = 0 To toolBarButton.DropDownMenu.MenuItems.Count - 1
                            toolBarButton.DropDownMenu.MenuItems.Item(j).Text = CStr(m_DictLangTexts.Item(ToolBarBtnDropDownDictKey(key, j)))
                        Next
                    End If 'Help + cyclic refresh
                End If

            End If 'no spearator
        Next

        ' Runs after the tooltips are replaced, so the interval suffix is added to the fresh
        ' localized text.
        UpdateCyclicRefreshTimeToToolTip()

        ' Rebuilds the language menu from scratch each time. The entry matching the mirror's
        ' current language is checked, and the button is disabled when there are no language ids.
        toolBarButton = m_ToolBarButtons.Item(ToolBarButtons.ChangeLanguage.ToString)
        If toolBarButton.Visible = True Then
            toolBarButton.DropDownMenu.MenuItems.Clear()
            toolBarButton.Enabled = (languageIds.Length > 0)
            For j = 0 To languageIds.Length - 1
                Dim key As String = ToolBarBtnDropDownDictKey(toolBarButton.Key, languageIds(j))
                menuItem = toolBarButton.DropDownMenu.MenuItems.Add(CStr(m_DictLangTexts.Item(key)))
                menuItem.Checked = (m_GUIMirror.CurrentLanguageId = languageIds(j))
                AddHandler menuItem.Click, AddressOf DropDownMenu_Click
            Next
        End If

        '******* Open Help
        toolBarButton = m_ToolBarButtons.Item(ToolBarButtons.OpenHelp.ToString)

        ' Each value is read as a two-string array: menu text first, help file path second.
        ' Entries with empty menu text are skipped. The menu text is the key used later to find
        ' the file, so two entries with the same text make Hashtable.Add throw.
        dictHelpMenuEntries = aGUIDataServer.GetHelpMenuEntries
        If dictHelpMenuEntries Is Nothing = False Then
            Dim strMenuEntry As String
            Dim strHelpFile As String
            toolBarButton.DropDownMenu.MenuItems.Clear()
            m_HelpNameFilePairs.Clear()
            Dim strHelpItem(1) As String
            ' Any entry enables the button; only more than one entry switches it to a drop-down,
            ' while a single entry is opened directly on click.
            toolBarButton.Enabled = (dictHelpMenuEntries.Values.Count > 0)
            If (dictHelpMenuEntries.Values.Count > 1) Then
                toolBarButton.Style = ToolBarButtonStyle.DropDownButton
            End If
            For Each strHelpItem In dictHelpMenuEntries.Values
                strMenuEntry = strHelpItem(0)
                strHelpFile = strHelpItem(1)
                If strMenuEntry.Length > 0 Then
                    menuItem = toolBarButton.DropDownMenu.MenuItems.Add(strMenuEntry)
                    AddHandler menuItem.Click, AddressOf DropDownMenu_Click
                    m_HelpNameFilePairs.Add(strMenuEntry, strHelpFile)
                End If
            Next strHelpItem
        End If 'dictHelpMenuEntries Is Nothing = False Then

        ' The label is measured with AutoSize, then fixed 6 pixels wider and centred vertically.
        ' For example, ToolBar1 height 28 and label height 16 give a spacing of 6, so the label
        ' sits 6 pixels from the top and from the right edge. ToolBar2 then starts 6 pixels left
        ' of the label, and ToolBar1 ends where ToolBar2 begins.
        If m_bOnlineMode AndAlso m_bShowGuiMode Then
            lblOnline.Text = CStr(m_DictLangTexts.Item("GuiOnlineDialog")).Trim
            lblOnline.AutoSize = True
            Dim sizeLabel As Size = lblOnline.Size
            lblOnline.AutoSize = False
            Dim spacing As Integer = (ToolBar1.Height - sizeLabel.Height) \ 2
            lblOnline.Size = New Size(sizeLabel.Width + 6, sizeLabel.Height)
            lblOnline.Location = New Point(Me.Width - lblOnline.Width - spacing, spacing)

            ToolBar2.Left = lblOnline.Left - spacing
            ToolBar2.Width = Me.Width - ToolBar2.Left
            ToolBar1.Width = ToolBar2.Left
            lblOnline.Visible = True
            ToolTip1.SetToolTip(lblOnline, CStr(m_DictLangTexts.Item("GuiSbDssDeviceToolTip")))
        Else
            ' Kein Device Dots Dialog
            ToolBar2.Left = Me.Width
            ' Without the label, ToolBar2 is moved to the right edge with zero width, so ToolBar1
            ' spans the whole control.
            ToolBar2.Width = 0
            ToolBar1.Width = Me.Width
            lblOnline.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Recomputes the enabled and pushed states of the read, write, cyclic refresh, print and
    ''' language buttons from the flags passed in and the selected node. Menu entries are enabled
    ''' one by one, and a button is enabled when any of its entries is. An
    ''' ArgumentOutOfRangeException ends the update silently and keeps the states already set.
    ''' </summary>
    Private Sub SetToolBarButtonsEnableState(ByVal aLocked As Boolean, _
                                             ByVal aDisabled As Boolean, _
                                             ByVal aCommunicationIsSet As Boolean, _
                                             ByVal abOnlineMode As Boolean)
        If m_SelTreeNode Is Nothing = True Then
            Return
        End If
        Dim rootGroup As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode = m_GUIMirror.GetRootGroupOfFunction(Nothing)
        Try

            Dim btnReadParameter As CToolBarButton = m_ToolBarButtons.Item(ToolBarButtons.ReadParameter.ToString)
            Dim btnWriteParameter As CToolBarButton = m_ToolBarButtons.Item(ToolBarButtons.WriteParameter.ToString)
            Dim btnCyclicRefresh As CToolBarButton = m_ToolBarButtons.Item(ToolBarButtons.CyclicRefresh.ToString)
            Dim btnChangeLanguage As CToolBarButton = Nothing
            Dim btnPrint As CToolBarButton


            ' Without communication nothing can be running, so pushed read, write and refresh
            ' buttons are released.
            If aCommunicationIsSet = False Then
                btnReadParameter.Pushed = False
                btnWriteParameter.Pushed = False
                btnCyclicRefresh.Pushed = False
            End If
            Dim cmReadDropDown As Menu.MenuItemCollection = btnReadParameter.DropDownMenu.MenuItems
            ' Entry 0 checks the function's root group and is never enabled in online mode. Entry
            ' 2 checks the selected node with NoneChilds, and entry 1 checks it with AllChilds.
            cmReadDropDown(0).Enabled = ((abOnlineMode = False) AndAlso IsNodeReadable(rootGroup, [Interface].NodeChildOption.NoneChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel))
            cmReadDropDown(2).Enabled = IsNodeReadable(m_SelTreeNode, [Interface].NodeChildOption.NoneChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)
            cmReadDropDown(1).Enabled = IsNodeReadable(m_SelTreeNode, [Interface].NodeChildOption.AllChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)
            Dim cmWriteDropDown As Menu.MenuItemCollection = btnWriteParameter.DropDownMenu.MenuItems
            cmWriteDropDown(0).Enabled = ((abOnlineMode = False) AndAlso IsNodeWriteable(rootGroup, [Interface].NodeChildOption.NoneChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel))
            cmWriteDropDown(2).Enabled = IsNodeWriteable(m_SelTreeNode, [Interface].NodeChildOption.NoneChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)
            cmWriteDropDown(1).Enabled = IsNodeWriteable(m_SelTreeNode, [Interface].NodeChildOption.AllChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)

            ' For example, if only entry 2 passes its check, the button stays enabled and its menu
            ' shows entries 0 and 1 greyed out.
            btnReadParameter.Enabled = (cmReadDropDown(0).Enabled OrElse cmReadDropDown(2).Enabled OrElse cmReadDropDown(1).Enabled)
            btnWriteParameter.Enabled = (cmWriteDropDown(0).Enabled OrElse cmWriteDropDown(2).Enabled OrElse cmWriteDropDown(1).Enabled)

            ' In online mode with m_OnlineReadWriteNoChildsNoDropDown set, a failing DirectChilds
            ' check turns the button into a push button with default entry 1. ToolBar1_ButtonClick
            ' then triggers item 1 directly, which ParameterSubset maps to the node-only request.
            ' Otherwise the drop-down style returns with no default entry.
            If abOnlineMode = True Then
                If btnReadParameter.Enabled Then
                    Dim isAllReadable As Boolean
                    isAllReadable = IsNodeReadable(m_SelTreeNode, [Interface].NodeChildOption.DirectChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)
                    If isAllReadable = False And m_OnlineReadWriteNoChildsNoDropDown Then
                        btnReadParameter.Style = Windows.Forms.ToolBarButtonStyle.PushButton
                        btnReadParameter.DefaultDropDownMenuItemIndex = CInt(PrintDropDownMenuItems.NodeAndChildParameter)
                    Else
                        btnReadParameter.Style = Windows.Forms.ToolBarButtonStyle.DropDownButton
                        btnReadParameter.DefaultDropDownMenuItemIndex = -1
                    End If


                End If
                If btnWriteParameter.Enabled Then
                    Dim isAllWriteable As Boolean
                    isAllWriteable = IsNodeWriteable(m_SelTreeNode, [Interface].NodeChildOption.DirectChilds, aLocked, aDisabled, aCommunicationIsSet, m_UserLevel)
                    If isAllWriteable = False And m_OnlineReadWriteNoChildsNoDropDown Then
                        btnWriteParameter.Style = Windows.Forms.ToolBarButtonStyle.PushButton
                        btnWriteParameter.DefaultDropDownMenuItemIndex = CInt(PrintDropDownMenuItems.NodeAndChildParameter)
                    Else
                        btnWriteParameter.Style = Windows.Forms.ToolBarButtonStyle.DropDownButton
                        btnWriteParameter.DefaultDropDownMenuItemIndex = -1
                    End If
                End If
            End If
            ' While refresh is running, its check passes False for the disabled flag, so a disable
            ' event alone does not grey out a running refresh. When not running, the button
            ' follows read entry 1.
            If btnCyclicRefresh.Pushed = True Then
                btnCyclicRefresh.Enabled = IsNodeReadable(m_SelTreeNode, [Interface].NodeChildOption.AllChilds, aLocked, False, aCommunicationIsSet, m_UserLevel)
            Else
                btnCyclicRefresh.Enabled = cmReadDropDown(1).Enabled
            End If

            btnPrint = m_ToolBarButtons.Item(ToolBarButtons.PrintParameter.ToString)

            Dim bN As Boolean
            Dim bC As Boolean

            Dim cmPrintDropDown As Menu.MenuItemCollection = btnPrint.DropDownMenu.MenuItems


            ' bN uses AllChilds and drives print entry 0; bC uses NoneChilds and drives entry 1.
            ' The button needs a printable function and at least one enabled entry.
            bN = IsNodePrintable(m_SelTreeNode, [Interface].NodeChildOption.AllChilds, aLocked, aDisabled, m_UserLevel)
            bC = IsNodePrintable(m_SelTreeNode, [Interface].NodeChildOption.NoneChilds, aLocked, aDisabled, m_UserLevel)
            cmPrintDropDown(CInt(PrintDropDownMenuItems.NodeParameter)).Enabled = bN
            cmPrintDropDown(CInt(PrintDropDownMenuItems.NodeAndChildParameter)).Enabled = bC
            btnPrint.Enabled = m_DtmFunctionPrintable And (bN Or bC)

            btnChangeLanguage = m_ToolBarButtons.Item(ToolBarButtons.ChangeLanguage.ToString)
            Dim menuItem As MenuItem
            ' The language cannot be switched while communication is set.
            For Each menuItem In btnChangeLanguage.DropDownMenu.MenuItems
                menuItem.Enabled = Not aCommunicationIsSet
            Next

            ' Only an online session with communication set colours the label; every other case
            ' resets it to transparent.
            If aCommunicationIsSet Then 'colored
                If abOnlineMode Then
                    lblOnline.BackColor = m_OnlineBackColor
                Else
                    lblOnline.BackColor = Color.Transparent
                End If
            Else
                lblOnline.BackColor = Color.Transparent
            End If

        Catch ex As ArgumentOutOfRangeException
        End Try

    End Sub

    ''' <summary>
    ''' Applies configuration key/value pairs one at a time, with each value trimmed. A recognised
    ''' key sets bCorrectEntry only when its value is usable. Afterwards an unrecognised key
    ''' (bFoundEntry True) is reported as an error with IncorrectEntry, and a recognised key with an
    ''' unusable value as a warning with IncorrectConfPattern. The refresh tooltip is updated at the
    ''' end because the default interval may have changed.
    ''' </summary>
    Private Sub SetConfiguration(ByVal aConfEntries As Hashtable, ByVal applPath As String)

        Dim bFoundEntry As Boolean
        Dim bCorrectEntry As Boolean
        Dim sConfValue As String
        Dim sConfKey As String
        Dim entryColor As Color

        For Each sConfKey In aConfEntries.Keys
            sConfValue = aConfEntries.Item(sConfKey).ToString.Trim
            bCorrectEntry = False
            bFoundEntry = False

            Select Case sConfKey
                Case "BACKCOLOR"
                    entryColor = [Interface].CGUIHelpers.ColorFromConfiguration(sConfValue)
                    If (entryColor.IsEmpty = False) Then
                        BackColor = entryColor
                        bCorrectEntry = True
                    End If

                Case "BUTTON_VISIBLE"
                    Dim arrButtonNames As String()
                    Dim str As String
                    Dim buttonIndex As Integer
                    Dim toolBarButton As CToolBarButton
                    Dim strCheckButtonInput As String
                    Dim sAllenumEntries As String
                    Dim bNotExistingEnum As Boolean

                    ' Underscores and spaces are removed but case is kept, so names must be upper
                    ' case to match the upper-cased keys; for example, "READ_PARAMETER, OPEN_HELP"
                    ' becomes "READPARAMETER" and "OPENHELP". Every button not named, separators
                    ' included, is hidden.
                    strCheckButtonInput = sConfValue.Replace("_", "").Replace(" ", "")
                    arrButtonNames = strCheckButtonInput.Split(","c)

                    'Set visibility of ToolBarButtons
                    For Each toolBarButton In m_ToolBarButtons
                        ' Visibility is applied before the names are checked, so it takes effect
                        ' even when the entry is later reported.
                        buttonIndex = Array.IndexOf(arrButtonNames, toolBarButton.Key.ToUpper)
                        If (buttonIndex >= 0) Then
                            toolBarButton.Visible = True
                        Else
                            toolBarButton.Visible = False
                        End If
                    Next

                    'Surveillance for not allowed input
                    sAllenumEntries = String.Join(",", System.Enum.GetNames(GetType(ToolBarButtons))).ToUpper()
                    bNotExistingEnum = False
                    ' A name is accepted if it occurs anywhere in the comma-joined upper-case enum
                    ' names, so the check works on substrings rather than on whole names.
                    For Each str In arrButtonNames
                        Dim index As Integer = -1
                        index = sAllenumEntries.IndexOf(str)
                        If index < 0 Then
                            bNotExistingEnum = True
                        End If
                    Next str
                    If bNotExistingEnum = False Then
                        bCorrectEntry = True
                    Else
                        bNotExistingEnum = False
                    End If

                ' Uses the same normalisation and name check as BUTTON_VISIBLE, but here the order
                ' is applied only when every name passes.
                Case "BUTTON_ORDER"
                    Dim arrButtonNames As String()
                    Dim str As String
                    Dim buttonIndex As Integer
                    Dim toolBarButton As CToolBarButton
                    Dim strCheckButtonInput As String
                    Dim sAllenumEntries As String
                    Dim bNotExistingEnum As Boolean

                    strCheckButtonInput = sConfValue.Replace("_", "").Replace(" ", "")
                    arrButtonNames = strCheckButtonInput.Split(","c)

                    sAllenumEntries = String.Join(",", System.Enum.GetNames(GetType(ToolBarButtons))).ToUpper()
                    bNotExistingEnum = False
                    For Each str In arrButtonNames
                        Dim index As Integer = -1
                        index = sAllenumEntries.IndexOf(str)
                        If index < 0 Then
                            bNotExistingEnum = True
                        End If
                    Next str

                    If bNotExistingEnum = False Then
                        bCorrectEntry = True
                    End If

                    If bCorrectEntry = True Then
                        'Set index of ToolBarButtons
                        For Each toolBarButton In m_ToolBarButtons
                            ' A listed button's new Index is its position in the list; for
                            ' example, "OPENHELP,READPARAMETER" moves OpenHelp to 0 and
                            ' ReadParameter to 1. Unlisted buttons keep their index. Each change
                            ' is copied to ToolBar1 by the IndexChanged case in ButtonChanged.
                            buttonIndex = Array.IndexOf(arrButtonNames, toolBarButton.Key.ToUpper)
                            If (buttonIndex > -1 AndAlso _
                                toolBarButton.Index <> buttonIndex) Then
                                'Set index of button
                                toolBarButton.Index = buttonIndex
                            End If
                        Next
                    End If
                ' Only "true" or "false", in any letter case, gets past this test, so
                ' Boolean.Parse cannot fail on the value.
                Case "IGNORE_DISABLING"
                    If String.Compare(sConfValue, Boolean.FalseString, True) = 0 Or _
                       String.Compare(sConfValue, Boolean.TrueString, True) = 0 Then
                        m_IgnoreDisabling = Boolean.Parse(sConfValue)
                        bCorrectEntry = True
                    End If

                ' Builds the interval menu from a comma list of seconds, where a "D" marks the
                ' default. For example, "1, 2D, 5" gives "1 sec", "2 sec" (checked, default 2) and
                ' "5 sec". Non-numeric, zero, negative and too-large values are skipped. Without a
                ' marked default, the first valid value is checked and used.
                Case "CYCLIC_REFRESH_SECONDS"
                    Dim btCyclicRefresh As CToolBarButton
                    btCyclicRefresh = m_ToolBarButtons.Item(ToolBarButtons.CyclicRefresh.ToString)
                    If btCyclicRefresh.Visible Then
                        Dim str As String
                        Dim arrDurations As String()
                        Dim duration As String
                        Dim rawDuration As Double
                        Dim entry As MenuItem
                        Dim cmBtnDropDown As ContextMenu
                        Dim defaultSet As Boolean
                        Dim firstDuration As Double

                        str = sConfValue.Replace(" ", "")
                        arrDurations = str.Split(","c)
                        If arrDurations.Length > 0 Then
                            ' The menu is built only while the button has none, so repeated
                            ' configuration does not add duplicate entries.
                            If btCyclicRefresh.DropDownMenu Is Nothing Then 'prevent entry duplicates
                                btCyclicRefresh.Style = ToolBarButtonStyle.DropDownButton
                                btCyclicRefresh.DropDownMenu = New ContextMenu
                                cmBtnDropDown = btCyclicRefresh.DropDownMenu
                                For Each sDuration As String In arrDurations
                                    duration = sDuration.Replace("D", "")
                                    If IsNumeric(duration) Then
                                        rawDuration = Val(duration)
                                        If rawDuration > 0 And rawDuration < Integer.MaxValue Then
                                            If cmBtnDropDown.MenuItems.Count = 0 Then
                                                firstDuration = rawDuration
                                            End If
                                            ' "0.###" keeps up to three decimals; for example,
                                            ' 0.25 becomes "0.25 sec" and 2 becomes "2 sec".
                                            ' DropDownMenu_Click later parses this text back after
                                            ' removing "sec".
                                            duration = rawDuration.ToString("0.###")
                                            entry = cmBtnDropDown.MenuItems.Add(duration & " sec")
                                            ' The test needs the D after at least one character,
                                            ' so "D5" yields the value 5 but no default mark.
                                            If (sDuration.IndexOf("D") > 0) Then
                                                'set check mark to default value
                                                entry.Checked = True
                                                defaultSet = True
                                                m_CyclicRefreshSecDefault = rawDuration
                                            End If
                                            AddHandler entry.Click, AddressOf DropDownMenu_Click
                                        End If 'valid duration
                                    End If 'duration is numeric
                                Next sDuration
                                If defaultSet = False AndAlso cmBtnDropDown.MenuItems.Count > 0 Then
                                    cmBtnDropDown.MenuItems.Item(0).Checked = True
                                    m_CyclicRefreshSecDefault = firstDuration
                                End If
                                ' A single valid value needs no choice: its entry is removed and
                                ' the button becomes a plain on/off push button, while
                                ' m_CyclicRefreshSecDefault keeps that value.
                                If cmBtnDropDown.MenuItems.Count = 1 Then 'remove single entry and set to Off/On mode
                                    entry = cmBtnDropDown.MenuItems.Item(0)
                                    RemoveHandler entry.Click, AddressOf DropDownMenu_Click
                                    cmBtnDropDown.MenuItems.Remove(entry)
                                    cmBtnDropDown.Dispose()
                                    cmBtnDropDown = Nothing
                                    btCyclicRefresh.Style = ToolBarButtonStyle.PushButton
                                End If 'Only one entry
                                ' The entry counts as correct whenever the menu was built, even if
                                ' no value in it was valid.
                                bCorrectEntry = True
                            End If
                        End If 'arrDurations.Length > 
                    End If 'btCyclicRefresh.Visible

                ' Each icon key takes an image path, with relative paths resolved against the
                ' application path. A missing or empty path leaves the icon unchanged and leads to
                ' a warning.
                Case "SHOW_IDENT_AREA"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.ShowIdentArea.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "SHOW_NAVIGATION_AREA"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.ShowNavigationArea.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "READ_PARAMETER"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.ReadParameter.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "WRITE_PARAMETER"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.WriteParameter.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "CYCLIC_REFRESH"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.CyclicRefresh.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "PRINT_PARAMETER"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.PrintParameter.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "CHANGE_LANGUAGE"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.ChangeLanguage.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "OPEN_HELP"
                    Dim img As Image

                    img = GetImageByPath(GetAbsolutePath(sConfValue, applPath))
                    If (Not img Is Nothing) Then
                        m_ToolBarButtons.Item(ToolBarButtons.OpenHelp.ToString).Icon = GetIcon(0, img)
                        bCorrectEntry = True
                    End If

                Case "SHOW_GUI_MODE"
                    If String.Compare(sConfValue, Boolean.FalseString, True) = 0 Or _
                       String.Compare(sConfValue, Boolean.TrueString, True) = 0 Then
                        m_bShowGuiMode = Boolean.Parse(sConfValue)
                        bCorrectEntry = True
                    End If

                Case "ONLINE_BACKCOLOR"
                    Dim clr As Color

                    clr = [Interface].CGUIHelpers.ColorFromConfiguration(sConfValue)
                    If (clr.IsEmpty = False) Then
                        m_OnlineBackColor = clr
                        bCorrectEntry = True
                    End If

                Case "ONLINE_READ_WRITE_NO_CHILDS_NO_DROPDOWN"
                    If String.Compare(sConfValue, Boolean.FalseString, True) = 0 Or _
                       String.Compare(sConfValue, Boolean.TrueString, True) = 0 Then
                        m_OnlineReadWriteNoChildsNoDropDown = Boolean.Parse(sConfValue)
                        bCorrectEntry = True
                    End If

                ' Unknown keys set bFoundEntry, which selects the error message below instead of
                ' the warning.
                Case Else
                    bFoundEntry = True
            End Select

            If bCorrectEntry = False Then
                ' Both messages are formatted with the Pattern table name and the offending key.
                Dim enumName As String = System.Enum.GetName(GetType([Interface].TableNames), [Interface].TableNames.Pattern)
                If bFoundEntry Then
                    ChangedGUI(New CGUIControlEventData(String.Format([Interface].CGUIMessages.Item([Interface].CGUIMessages.Keys.IncorrectEntry), enumName, sConfKey), System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Error_), Me)
                Else
                    ChangedGUI(New CGUIControlEventData(String.Format([Interface].CGUIMessages.Item([Interface].CGUIMessages.Keys.IncorrectConfPattern), enumName, sConfKey), System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Warning), Me)
                End If
            End If
        Next

        UpdateCyclicRefreshTimeToToolTip()

    End Sub

    ''' <summary>
    ''' Loads an image file as a bitmap no larger than 16x16. The file bitmap is copied and disposed
    ''' at once so the file is not kept open, and MakeTransparent then makes the lower-left pixel's
    ''' colour transparent. Images larger than 16 in either direction are stretched to exactly
    ''' 16x16; for example, 32x24 becomes 16x16 without keeping the aspect ratio. An empty path or
    ''' missing file gives Nothing.
    ''' </summary>
    Private Function GetImageByPath(ByVal aImgPath As String) As Drawing.Image
        Dim img As Bitmap

        If aImgPath = "" Or aImgPath Is Nothing Then
            Return Nothing
        End If

        If File.Exists(aImgPath) = False Then
            Return Nothing
        End If

        Using fileImg As New Bitmap(aImgPath)
            img = New Bitmap(fileImg)
        End Using
        img.MakeTransparent()
        If img.Width > 16 Or img.Height > 16 Then
            Dim scaledImg As New Bitmap(img, 16, 16)
            img.Dispose()
            Return scaledImg
        End If
        Return img

    End Function

    ''' <summary>
    ''' Resolves a configured path. A path without a root is combined with the application path, a
    ''' rooted one is kept, and both are normalised by GetFullPath. For example, "icons\read.png"
    ''' under application path "C:\App" becomes "C:\App\icons\read.png", and ".." parts are
    ''' resolved. Empty input returns an empty string, which GetImageByPath turns into Nothing.
    ''' </summary>
    Private Function GetAbsolutePath(ByVal aConfigPath As String, ByVal aApplPath As String) As String
        Dim pathRoot As String
        Dim absolutePath As String

        If aConfigPath = "" Or aConfigPath Is Nothing Then
            Return ""
        End If

        pathRoot = Path.GetPathRoot(aConfigPath)
        If pathRoot = "" Then
            absolutePath = Path.Combine(aApplPath, aConfigPath)
        Else
            absolutePath = aConfigPath
        End If

        absolutePath = Path.GetFullPath(absolutePath)
        Return absolutePath

    End Function 'GetAbsolutePath

    ''' <summary>
    ''' Update tooltip of cyclic refresh button showing chosen or default cyclic interval time.
    ''' </summary>
    Private Sub UpdateCyclicRefreshTimeToToolTip()
        ' Replaces the first "(...)" part of the tooltip with the current interval, or appends
        ' one. For example, "Cyclic refresh (2 sec)" with 0.5 becomes "Cyclic refresh (0.5 sec)".
        ' A "(" at position 0 is not recognised, so a new suffix is appended instead.
        Dim btn As CToolBarButton = m_ToolBarButtons.Item(ToolBarButtons.CyclicRefresh.ToString)
        Dim refreshTime As Double = m_CyclicRefreshSecDefault
        Dim newRefreshInfo As String = "(" & refreshTime.ToString("0.###") & " sec)"
        Dim indexStart As Integer = btn.ToolTipText.IndexOf("(")
        Dim indexEnd As Integer = btn.ToolTipText.IndexOf(")")

        If indexStart > 0 And indexEnd > 0 Then
            Dim oldRefreshInfo As String = btn.ToolTipText.Substring(indexStart, indexEnd - indexStart + 1)

            btn.ToolTipText = btn.ToolTipText.Replace(oldRefreshInfo, newRefreshInfo)
        Else
            btn.ToolTipText += " " & newRefreshInfo
        End If
    End Sub

    ''' <summary>
    ''' Turns a read or write button plus the picked item's Index into a communication request: 0 is
    ''' all, 1 is node only, 2 is node with children. Any other button or index, or a missing
    ''' argument, yields None.
    ''' </summary>
    Private Function GetGuiCommunicationRequestByMenuItem(ByVal aToolbarButton As CToolBarButton, ByVal aMenuItem As MenuItem) As GuiCommunicationRequest
        If aToolbarButton Is Nothing Then
            Return GuiCommunicationRequest.None
        End If

        If aMenuItem Is Nothing Then
            Return GuiCommunicationRequest.None
        End If

        Select Case aToolbarButton.Key
            Case ToolBarButtons.ReadParameter.ToString
                Select Case aMenuItem.Index
                    Case ParameterSubset.AllParameter
                        Return GuiCommunicationRequest.ReadAll
                    Case ParameterSubset.NodeParameter
                        Return GuiCommunicationRequest.ReadNodeOnly
                    Case ParameterSubset.NodeAndChildParameter
                        Return GuiCommunicationRequest.ReadNodeChilds
                End Select

            Case ToolBarButtons.WriteParameter.ToString
                Select Case aMenuItem.Index
                    Case ParameterSubset.AllParameter
                        Return GuiCommunicationRequest.WriteAll
                    Case ParameterSubset.NodeParameter
                        Return GuiCommunicationRequest.WriteNodeOnly
                    Case ParameterSubset.NodeAndChildParameter
                        Return GuiCommunicationRequest.WriteNodeChilds
                End Select

        End Select

        Return GuiCommunicationRequest.None
    End Function


#End Region 'Methods

#Region "CGUIColleague Members"
    ''' <summary>
    ''' Mediator entry point; every event is answered as processed, whether or not it is handled
    ''' here.
    ''' </summary>
    Public Overrides Function UpdateGUI(ByVal aEventData As Pattern.Mediator.CGUIEventData) As Pattern.Mediator.CGUIEventData.eResult

        Dim btnShowIdentArea As CToolBarButton

        Select Case aEventData.EventId

            Case Pattern.Mediator.CGUIEventData.EventIds.UserLevelChanged
                Dim guiEventData As CGUIControlEventData = DirectCast(aEventData, CGUIControlEventData)
                m_UserLevel = guiEventData.UserLevel

            Case EventIds.ToolBarButtonClicked

            Case EventIds.IdentAreaVisibleChanged
                ' Vom IdentificationArea kommend das Aus/Einblenden auf der ToolBar kontrollieren
                Try
                    Dim identEventData As MIDETRA.DTM.GUI.Controls.IdentificationArea.CIdentEventData = DirectCast(aEventData, MIDETRA.DTM.GUI.Controls.IdentificationArea.CIdentEventData)
                    btnShowIdentArea = m_ToolBarButtons.Item(ToolBarButtons.ShowIdentArea.ToString)
                    ' Pushed means the area is hidden, so the button is the inverse of Visible
                    ' here and equal to Hidden below.
                    btnShowIdentArea.Pushed = Not identEventData.Visible
                Catch ex As ArgumentOutOfRangeException
                End Try

            Case EventIds.NavigationAreaVisibleChanged
                ' Vom NavigationArea kommend das Aus/Einblenden auf der ToolBar kontrollieren
                Try
                    Dim areaEventData As MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData = DirectCast(aEventData, MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData)
                    Dim toolBarButton As CToolBarButton
                    toolBarButton = m_ToolBarButtons.Item(ToolBarButtons.ShowNavigationArea.ToString)
                    toolBarButton.Pushed = areaEventData.Hidden
                Catch ex As ArgumentOutOfRangeException
                End Try


            Case EventIds.CommunicationStateChanged
                Dim guiEventData As CGUIControlEventData = DirectCast(aEventData, CGUIControlEventData)
                If (Not guiEventData Is Nothing) Then
                    ' Only a real change of the flag triggers a recompute.
                    If (guiEventData.CommunicationIsSet <> m_CommunicationIsSet) Then
                        m_CommunicationIsSet = guiEventData.CommunicationIsSet
                        SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)
                    End If
                End If

            Case EventIds.ToolBarButtonReleased
                Dim event_data As CToolBarEventData = DirectCast(aEventData, CToolBarEventData)
                If (Not event_data Is Nothing) Then
                    ' Releasing ends the pushed state set when an operation started; for read and
                    ' write this also restores the drop-down menu in ButtonChanged.
                    m_ToolBarButtons.Item(event_data.Button.Key).Pushed = False
                End If

            Case EventIds.NavigationNodeChangedWithLastDetailedViewType
                Dim event_data As MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData = DirectCast(aEventData, MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData)
                If (Not event_data Is Nothing) Then
                    ' Only the node is stored here; button states follow on the next
                    ' FunctionChanged or other state event.
                    m_SelTreeNode = event_data.NavigationNode
                End If

            Case EventIds.FunctionChanged
                SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)

            Case EventIds.ToolBarButtonsCreated
                Dim e As CToolBarEventData = DirectCast(aEventData, CToolBarEventData)
                If (Not e Is Nothing) Then
                    ' Order matters here. The mirror must be set before SetConfiguration
                    ' (application path) and before GetDictionaryText (language ids).
                    ' Configuration must also run first so that the dictionary keys follow the
                    ' configured visibility.
                    Me.m_GUIMirror = e.GUIDataServer.Mirror
                    m_DtmFunctionPrintable = e.IsFunctionPrintable
                    m_bOnlineMode = e.OnlineMode
                    If (Not e.ConfigurationEntries Is Nothing) AndAlso (e.ConfigurationEntries.Count > 0) Then
                        Me.SetConfiguration(e.ConfigurationEntries, Me.m_GUIMirror.Environment.ApplicationPath)
                    End If
                    GetDictionaryText(e.GUIDataServer)
                End If

            Case EventIds.DictionaryTextRefresh
                Dim e As CGUIControlEventData = DirectCast(aEventData, CGUIControlEventData)
                If (Not e Is Nothing) Then
                    GetDictionaryText(e.GUIDataServer)
                End If

            Case EventIds.GuiLocked
                m_Locked = True
                SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)

            Case EventIds.GuiUnLocked
                m_Locked = False
                SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)

            Case EventIds.GuiDisabled
                ' With IGNORE_DISABLING the flag stays as it was, but the states are still
                ' recomputed.
                If m_IgnoreDisabling = False Then
                    m_Disabled = True
                End If

                SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)

            Case EventIds.GuiEnabled
                If m_IgnoreDisabling = False Then
                    m_Disabled = False
                End If

                SetToolBarButtonsEnableState(m_Locked, m_Disabled, m_CommunicationIsSet, m_bOnlineMode)

        End Select

        Return Pattern.Mediator.CGUIEventData.eResult.eProcessed

    End Function
#End Region

#Region "Communication to parent"
    ''' <summary>
    ''' Tells the mediator a plain button was clicked; the result is not acted on.
    ''' </summary>
    Private Sub ChangedGUIButtonClicked(ByVal aToolBarButton As CToolBarButton)
        Dim eventData As New CToolBarEventData(EventIds.ToolBarButtonClicked, aToolBarButton)
        If Me.ChangedGUI(eventData, Me) = Pattern.Mediator.CGUIEventData.eResult.eNotProcessed Then

        End If

    End Sub

    Private Sub ChangedGUIButtonCreated(ByVal aToolBarButton As CToolBarButton)
        Dim eventData As New CToolBarEventData(EventIds.ToolBarButtonCreated, aToolBarButton)
        Me.ChangedGUI(eventData, Me)
    End Sub

    ''' <summary>
    ''' If no colleague processes a drop-down pick, a button pushed by the pick is released again so
    ''' it does not stay stuck.
    ''' </summary>
    Private Sub ChangedGUIDropDownButtonClicked(ByVal aToolBarButton As CToolBarButton, ByVal aMenuItem As MenuItem)
        Dim eventData As New CToolBarEventData(EventIds.DropDownButtonClicked, aToolBarButton, aMenuItem)
        If (Me.ChangedGUI(eventData, Me) = Pattern.Mediator.CGUIEventData.eResult.eNotProcessed) AndAlso aToolBarButton.Pushed Then
            aToolBarButton.Pushed = False
        End If

    End Sub

#End Region

#Region "Communication with parent"
    ''' <summary>
    ''' Retrieves for external clients the cyclic refresh time in milliseconds
    ''' </summary>
    ''' <returns>cyclic refresh time in milliseconds.</returns>
    ''' <remarks>Access to parameters out of the tool bar menu might retrieve some default settings.</remarks>
    Public Function GetCyclicRefreshInterval() As Integer
        ' Converts seconds to milliseconds; for example, 2 gives 2000 and 0.25 gives 250, with
        ' CInt rounding any remaining fraction.
        Dim interval_ms As Double = m_CyclicRefreshSecDefault * 1000
        Return CInt(interval_ms)
    End Function

#End Region

#Region "m_ToolBarButtons"
    ''' <summary>
    ''' Appends a system button matching the new entry, then announces the entry to the mediator.
    ''' </summary>
    Private Sub m_ToolBarButtons_ButtonAdded(ByVal aButton As CToolBarButton) Handles m_ToolBarButtons.ButtonAdded
        Dim ButtonAdded As ToolBarButton

        ButtonAdded = CreateToolBarButton(aButton)
        ToolBar1.Buttons.Add(ButtonAdded)
        ChangedGUIButtonCreated(aButton)
    End Sub

    Private Sub m_ToolBarButtons_ButtonInserted(ByVal aButton As CToolBarButton) Handles m_ToolBarButtons.ButtonInserted
        Dim ButtonInserted As ToolBarButton

        ButtonInserted = CreateToolBarButton(aButton)
        ' Inserted at the entry's Index so both collections keep the same order.
        ToolBar1.Buttons.Insert(aButton.Index, ButtonInserted)
        ChangedGUIButtonCreated(aButton)
    End Sub

    ''' <summary>
    ''' Copies one property change of a CToolBarButton onto its system button. Entries without an
    ''' index or without a linked system button are ignored.
    ''' </summary>
    Private Sub m_ToolBarButtons_ButtonChanged(ByVal aButton As CToolBarButton, ByVal aChangedEvent As CToolBarButton.ButtonChangedEvents) Handles m_ToolBarButtons.ButtonChanged
        Dim sysExc As SystemException = Nothing
        Dim sysToolBarButton As ToolBarButton = Nothing
        Dim sysToolBarButtons As System.Windows.Forms.ToolBar.ToolBarButtonCollection

        ' Get corresponding toolbar button for sender
        If (aButton Is Nothing) Then
            Exit Sub
        End If
        If (aButton.Index = -1) Then
            Exit Sub
        End If

        sysToolBarButton = aButton.SystemToolBarButton
        If (sysToolBarButton Is Nothing) Then
            Exit Sub
        End If

        Select Case aChangedEvent
            Case CToolBarButton.ButtonChangedEvents.EnabledChanged
                sysToolBarButton.Enabled = aButton.Enabled

            Case CToolBarButton.ButtonChangedEvents.PushedChanged
                sysToolBarButton.Pushed = aButton.Pushed
                ToolBar1.Update()

                ' The refresh tooltip switches between the normal and the "Stop" text, then gets
                ' the interval suffix again.
                If (aButton.Key = ToolBarButtons.CyclicRefresh.ToString()) Then
                    'Change ToolTip
                    Dim key As String = aButton.Key
                    If (aButton.Pushed) Then ' Then update is stopped
                        key &= "Stop"
                    End If
                    aButton.ToolTipText = CStr(Me.m_DictLangTexts(Me.ToolBarBtnDictKey(key)))
                    UpdateCyclicRefreshTimeToToolTip()
                ElseIf (aButton.Key = ToolBarButtons.ReadParameter.ToString()) Or _
                    (aButton.Key = ToolBarButtons.WriteParameter.ToString()) Then
                    'The drop-down menus should be deleted in the pushed state.
                    If (sysToolBarButton.Pushed = True) Then
                        ' An empty menu: Mono's setter refuses Nothing.
                        sysToolBarButton.DropDownMenu = New ContextMenu
                    Else
                        ' When released, the real menu is attached again.
                        sysToolBarButton.DropDownMenu = aButton.DropDownMenu
                    End If
                End If

            Case CToolBarButton.ButtonChangedEvents.ToolTipTextChanged
                sysToolBarButton.ToolTipText = GetButtonToolTipText(aButton, ShowToolTips)

            Case CToolBarButton.ButtonChangedEvents.StyleChanged
                sysToolBarButton.Style = aButton.Style

            Case CToolBarButton.ButtonChangedEvents.VisibleChanged
                sysToolBarButton.Visible = aButton.Visible

            ' Moves the system button by inserting it at the new index and removing the old
            ' occurrence. When moving to a later index, the old occurrence stays at i. When moving
            ' to an earlier one it shifts up; for example, moving from i = 4 to Index 1 leaves the
            ' old one at 5, where it is removed.
            Case CToolBarButton.ButtonChangedEvents.IndexChanged

                sysToolBarButtons = ToolBar1.Buttons
                Dim i As Integer = sysToolBarButtons.IndexOf(sysToolBarButton)
                If (i <> aButton.Index) Then
                    sysToolBarButtons.Insert(aButton.Index, sysToolBarButton)
                    If (aButton.Index > i) Then
                        sysToolBarButtons.RemoveAt(i)
                    Else
                        sysToolBarButtons.RemoveAt(i + 1)
                    End If
                End If

            Case CToolBarButton.ButtonChangedEvents.IconChanged
                SetToolBarButtonIcon(aButton, ToolBar1, sysToolBarButton)
                ' Invalidates the control and its children so the replaced image is drawn again.
                ToolBar1.Invalidate(True)

            Case CToolBarButton.ButtonChangedEvents.DropDownMenuChanged
                sysToolBarButton.DropDownMenu = aButton.DropDownMenu

        End Select
    End Sub

    ''' <summary>
    ''' Removes the system button at aIndex together with its image, then lowers every higher image
    ''' index so each still points at the same image. For example, after image 3 is removed, a
    ''' button using image 5 uses 4. An ArgumentOutOfRangeException is reported through ChangedGUI.
    ''' </summary>
    Private Sub m_ToolBarButtons_ButtonRemoved(ByVal aIndex As Integer) Handles m_ToolBarButtons.ButtonRemoved
        Dim sysToolBarButton As ToolBarButton

        Dim sysToolBarButtons As System.Windows.Forms.ToolBar.ToolBarButtonCollection = ToolBar1.Buttons
        If (sysToolBarButtons Is Nothing) Then
            Exit Sub
        End If

        Try
            Dim index As Integer = sysToolBarButtons(aIndex).ImageIndex

            ToolBar1.ImageList.Images.RemoveAt(index)
            sysToolBarButtons.RemoveAt(aIndex)

            For Each sysToolBarButton In sysToolBarButtons
                If sysToolBarButton.ImageIndex > index Then
                    sysToolBarButton.ImageIndex -= 1
                End If
            Next
        Catch ex As ArgumentOutOfRangeException
            ChangedGUI(New CGUIControlEventData(ex, System.Reflection.MethodBase.GetCurrentMethod), Me)
        End Try
    End Sub

#End Region
#Region "Control"
    ''' <summary>
    ''' Maps the clicked system button back to its CToolBarButton by position, which relies on both
    ''' collections having the same order. Read, write, help, print and language ignore clicks while
    ''' pushed, that is while their action runs; otherwise they open help directly, show their menu
    ''' or trigger the default entry. Cyclic refresh toggles and reports; every other button just
    ''' reports.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick

        Dim toolBarIndex As Integer = e.Button.Parent.Buttons.IndexOf(e.Button)
        If toolBarIndex >= 0 Then
            Dim toolbarButton As CToolBarButton = m_ToolBarButtons(toolBarIndex)
            Select Case toolbarButton.Key
                Case ToolBarButtons.ReadParameter.ToString, ToolBarButtons.WriteParameter.ToString, ToolBarButtons.OpenHelp.ToString, ToolBarButtons.PrintParameter.ToString, ToolBarButtons.ChangeLanguage.ToString
                    If toolbarButton.Pushed Then
                        Exit Sub
                    Else

                        If toolbarButton.Key = ToolBarButtons.OpenHelp.ToString And toolbarButton.DropDownMenu.MenuItems.Count = 1 Then
                            'There is only one Help file, so it directly opens
                            'Attention: DropDownMenu_Click Sub must not be executed directly since it is graphically incorrect
                            m_CurrDropDownButton = toolbarButton
                            DropDownMenu_Click(toolbarButton.DropDownMenu.MenuItems(0), New EventArgs())
                        ElseIf Not m_OnlineReadWriteNoChildsNoDropDown Or toolbarButton.Style = ToolBarButtonStyle.DropDownButton Then

                            ' The menu opens below the button, and the button is recorded so
                            ' DropDownMenu_Click knows which button owns the picked item.
                            toolbarButton.DropDownMenu.Show(ToolBar1, New Point(e.Button.Rectangle.X, e.Button.Rectangle.Bottom))
                            m_CurrDropDownButton = toolbarButton
                        Else
                            ' Push-button mode from online configuration: the default entry must
                            ' lie inside the menu, otherwise the click does nothing.
                            Dim defaultMenuEntry As Integer = toolbarButton.DefaultDropDownMenuItemIndex
                            If toolbarButton.Style = ToolBarButtonStyle.PushButton AndAlso defaultMenuEntry > -1 AndAlso defaultMenuEntry < toolbarButton.DropDownMenu.MenuItems.Count Then
                                m_CurrDropDownButton = toolbarButton
                                DropDownMenu_Click(toolbarButton.DropDownMenu.MenuItems(defaultMenuEntry), New EventArgs())
                            End If 'Default entry is valid
                        End If 'No drop down is shown
                    End If
                Case ToolBarButtons.CyclicRefresh.ToString
                    ' Toggled before reporting so receivers see the new on/off state.
                    toolbarButton.Pushed = Not toolbarButton.Pushed
                    ChangedGUIButtonClicked(toolbarButton)
                Case Else
                    ChangedGUIButtonClicked(toolbarButton)
            End Select 'Select Case toolbarButton.Key
        End If
    End Sub

    ''' <summary>
    ''' A click on the arrow opens the menu through the toolbar itself; only the owning button is
    ''' recorded here for DropDownMenu_Click.
    ''' </summary>
    Private Sub ToolBar1_ButtonDropDown(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonDropDown

        Dim toolBarIndex As Integer = e.Button.Parent.Buttons.IndexOf(e.Button)
        If toolBarIndex >= 0 Then
            m_CurrDropDownButton = m_ToolBarButtons(toolBarIndex)
        End If
    End Sub

    Private Sub ToolBar1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolBar1.SizeChanged
        ' Keeps the host control and ToolBar2 as tall as ToolBar1.
        If ToolBar1.Height <> Height Then
            Height = ToolBar1.Height
            ToolBar2.Height = ToolBar1.Height
        End If
    End Sub

    Private Sub CToolBar_ShowToolTipsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ShowToolTipsChanged
        Dim ctrlToolBar As CToolBar

        ' Get visibility of ToolTipText of buttons from Parent
        ctrlToolBar = CType(sender, CToolBar)

        ' ToolTip1 serves lblOnline; button tooltips are switched separately by blanking their
        ' texts.
        ToolTip1.Active = ctrlToolBar.ShowToolTips
        ' Set ToolTipText visibility of Buttons
        UpdateToolBarToolTipTextVisible()

    End Sub

    Private Sub CToolBar_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

        ' Reports the disposal through ChangedGUI with standard severity.
        ChangedGUI(New CGUIControlEventData("", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Standard), Me)

    End Sub

    Private Sub CToolBar_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Keeps ToolBar2 aligned to the right edge when the control resizes.
        ToolBar2.Left = Me.Width - ToolBar2.Width
    End Sub

    Private Sub lblOnline_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOnline.Click
        'Aus unerklärlichen Gründen wird der Hintergrund des Tooltip nicht korrekt angezeigt. 
        'Er wird über das Label angezeigt. Manchmal wird der Tooltip gar nicht dargestellt.
        'Über den Trick, dass das Anzeigen des Tooltips kurz unterdrückt wird, wird dessen darstellung wieder korrekt.
        ToolTip1.Active = False
        ToolTip1.Active = True
    End Sub

    ''' <summary>
    ''' Returns the command for communication according to GUI requirements.
    ''' </summary>
    ''' <remarks>Also set pushed state of read/write menu depending on corresponding selected toolbar button depending on 
    ''' selected entry in drop down menu according to individual submenu setting.</remarks>
    Public Sub DropDownMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Handles every drop-down item of every button, taking the owning button from
        ' m_CurrDropDownButton, which the click and arrow handlers set. Only senders whose exact
        ' type is MenuItem are accepted.
        If sender Is Nothing Then Exit Sub

        If Not sender.GetType().Equals(GetType(MenuItem)) Then
            Exit Sub
        End If

        Dim mi As MenuItem = DirectCast(sender, MenuItem)
        If mi Is Nothing Then Exit Sub

        If m_CurrDropDownButton Is Nothing Then
            Exit Sub ' should never happen
        End If

        Select Case m_CurrDropDownButton.Key
            Case ToolBarButtons.OpenHelp.ToString
                Dim info As String
                Dim sHelpFile As String
                ' Help files open only once the private dialog is enabled; otherwise a localized
                ' warning is shown. The menu text selects the file, which Process.Start opens. A
                ' failure is shown together with the file path and reported.
                If m_GUIMirror.Environment.PrivateDialogEnabled = False Then
                    info = CStr(m_DictLangTexts.Item("GuiMsgPrivateDialogNotYetEnable"))
                    m_GUIMirror.Environment.DisplayMessage(info, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
                Else
                    If (m_HelpNameFilePairs.Contains(mi.Text)) Then
                        sHelpFile = CStr(m_HelpNameFilePairs.Item(mi.Text))
                        Try
                            Process.Start(sHelpFile)
                        Catch ex As Exception
                            info = ex.Message & Environment.NewLine & sHelpFile
                            m_GUIMirror.Environment.DisplayMessage(info, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
                            ChangedGUI(New CGUIControlEventData(info, System.Reflection.MethodBase.GetCurrentMethod), Me)
                        End Try
                    End If
                End If

            Case ToolBarButtons.ReadParameter.ToString, ToolBarButtons.WriteParameter.ToString
                Dim btn As CToolBarButton
                btn = m_CurrDropDownButton
                ' Pushing first marks the operation as running and, through ButtonChanged, empties
                ' the drop-down. If the request is not sent, the button is released again.
                btn.Pushed = Not btn.Pushed

                Dim request As GuiCommunicationRequest
                request = GetGuiCommunicationRequestByMenuItem(btn, mi)

                If Not SendCommunicationRequest(request, m_SelTreeNode) Then
                    If (m_CurrDropDownButton IsNot Nothing) AndAlso (m_CurrDropDownButton.Pushed = True) Then
                        m_CurrDropDownButton.Pushed = False

                    End If
                End If


            Case ToolBarButtons.CyclicRefresh.ToString

                ' Picking an interval always starts refresh; every other entry is unchecked so
                ' only the pick stays checked.
                m_CurrDropDownButton.Pushed = True 'start cyclic refresh even if stated by toggle. 

                For Each cyclicRefreshInterval As MenuItem In m_CurrDropDownButton.DropDownMenu.MenuItems
                    cyclicRefreshInterval.Checked = False
                Next

                'Check new selected entry
                mi.Checked = True

                Dim rawCyclicRefreshInterval__s As String
                ' For example, "0.5 sec" becomes "0.5" and is stored as 0.5 seconds; text that is
                ' not numeric leaves the interval unchanged.
                rawCyclicRefreshInterval__s = mi.Text.Replace("sec", "").Trim
                If (IsNumeric(rawCyclicRefreshInterval__s)) Then
                    m_CyclicRefreshSecDefault = CDbl(rawCyclicRefreshInterval__s)
                End If
                UpdateCyclicRefreshTimeToToolTip()
                ChangedGUIDropDownButtonClicked(m_CurrDropDownButton, mi)

            Case Else

                ' Print and language picks toggle the pushed state and notify the mediator; an
                ' unprocessed pick is released again by ChangedGUIDropDownButtonClicked.
                m_CurrDropDownButton.Pushed = Not m_CurrDropDownButton.Pushed
                ChangedGUIDropDownButtonClicked(m_CurrDropDownButton, mi)

        End Select
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        ' Die eigentliche Implementierung des Verhaltens nach dem Zeichnen des Hintergrunds. 
        If (m_IsWinXpOrGreater = True) Then
            ' The original behaviour of background painting is implemented in the base class.
            MyBase.OnPaintBackground(pevent)
        Else
            ' If background does not need to be drawn invalidate is called to avoid
            ' unwanted overdrawing of toolbar.
            ToolBar1.Invalidate(pevent.ClipRectangle)
        End If
    End Sub
#End Region


End Class
End Namespace
