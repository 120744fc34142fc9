Option Strict On
Option Explicit On 

Imports System.Drawing
Imports System.Windows.Forms

Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versioning

Namespace ToolBar
''' <summary>
''' Specialized event class for the CToolBarComp
''' </summary>
''' <seealso cref="MIDETRA.DTM.GUI.Controls.ToolBar.CToolBarComp"></seealso>
<CLSCompliant(False)>
Public Class CToolBarEventData
    Inherits CGUIEventServerData

#Region "Attributes"
    ''' <summary>
    ''' Contains the toolbar comp button
    ''' </summary>
    Private m_button As CToolBarButton
    ''' <summary>
    ''' Contains the toolbar comp popup menu entry
    ''' </summary>
    Private m_MenuItem As MenuItem
    ''' <summary>
    ''' Contains the flag from NavigationNode if this node is printable
    ''' </summary>
    Private m_IsFunctionPrintable As Boolean

    ''' <summary>
    ''' This flag is set only by the data-server constructor; it is False when the event is built
    ''' from a button or a menu item.
    ''' </summary>
    Private m_bOnlineMode As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Access function for the button.
    ''' </summary>
    ''' <value>Set the button</value>
    ''' <remarks>Use it to get the button and inform the using class</remarks>
    Public ReadOnly Property Button() As CToolBarButton
        Get
            Return Me.m_button
        End Get
    End Property

    ''' <summary>
    ''' Access function for the MenuItem.
    ''' </summary>
    ''' <value>Set the MenuItem</value>
    ''' <remarks>Use it to get the MenuElement and inform the using class</remarks>
    Public ReadOnly Property MenuItem() As MenuItem
        Get
            Return Me.m_MenuItem
        End Get
    End Property

    ''' <summary>
    ''' Access function for the printable function flag.
    ''' </summary>
    ''' <value>Set the printable function flag.</value>
    ''' <remarks>Use it to get the FunctionPrintable flag and inform the using class</remarks>
    Public ReadOnly Property IsFunctionPrintable() As Boolean
        Get
            Return Me.m_IsFunctionPrintable
        End Get
    End Property

    Public ReadOnly Property OnlineMode() As Boolean
        Get
            Return m_bOnlineMode
        End Get
    End Property
#End Region

#Region "Subroutines and Functions"

    ''' <summary>
    ''' Constructor to initialize the view.
    ''' </summary>
    ''' <param name="aEventId">Id of the event = type.</param>
    ''' <param name="aButton">The event comes from a button</param>
    <CLSCompliant(False)> _
    Public Sub New(ByVal aEventId As Integer, ByVal aButton As CToolBarButton)
        ' With this constructor MenuItem stays Nothing and both flags stay False.
        MyBase.New(aEventId)
        Me.m_button = aButton
    End Sub


    ''' <summary>
    ''' Constructor to initialize the view.
    ''' </summary>
    ''' <param name="aEventId">Id of the event = type.</param>
    ''' <param name="aButton">The event comes from a button</param>
    ''' <param name="aMenuItem">The event comes from a menu element</param>
    <CLSCompliant(False)> _
    Public Sub New(ByVal aEventId As Integer, ByVal aButton As CToolBarButton, ByVal aMenuItem As MenuItem)
        MyBase.New(aEventId)
        Me.m_button = aButton
        Me.m_MenuItem = aMenuItem
    End Sub

    ''' <summary>
    ''' Constructor to initialize the view.
    ''' </summary>
    ''' <param name="aEventId">Id of the event = type.</param>
    ''' <param name="aGUIDataServer">The data server of the event</param>
    ''' <param name="aIsFunctionPrintable">contains the information if this node is printable</param>
    ''' <param name="abOnlineMode">contains the information if the online mode is active</param>
    <CLSCompliant(False)> _
    Public Sub New(ByVal aEventId As Integer, ByVal aGUIDataServer As IGUIDataServer, ByVal aIsFunctionPrintable As Boolean, ByVal abOnlineMode As Boolean)
        ' With this constructor Button and MenuItem stay Nothing.
        MyBase.New(aEventId, aGUIDataServer)
        Me.m_IsFunctionPrintable = aIsFunctionPrintable
        Me.m_bOnlineMode = abOnlineMode
    End Sub

#End Region

End Class

''' <summary>
''' Specialized toolbar
''' </summary>
''' <remarks>
''' If running on Windows XP or later, the XP-Design with Animation 
''' is used. Otherwise the old design without animation is used.
''' </remarks>
''' <seealso cref="MIDETRA.DTM.GUI.Controls.ToolBar.CToolBarButton"></seealso>
''' <seealso cref="MIDETRA.DTM.GUI.Controls.ToolBar.CToolBarButtonCollection"></seealso>
Public Class CToolBarComp
    Inherits System.Windows.Forms.ToolBar

#Region "Attributes"
    ''' <summary>
    ''' Message number for repaint after button toggle
    ''' </summary>
    Const WM_PAINT As Integer = &HF

    ''' <summary>
    ''' Indicator, wheter currently running on XP
    ''' </summary>
    Private m_IsWinXpOrGreater As Boolean

#End Region

#Region "Subroutines and Functions"

    ''' <summary>
    ''' Constructor to initialize the view.
    ''' </summary>
    ''' <remarks>
    ''' Ensures, that correct design style for current operating system is used
    ''' </remarks>
    Public Sub New()
        ' Version 5.1 and later counts as XP or greater. Example: 5.0 gives False, 5.1 gives True,
        ' and 6.0 gives True through the first test alone.
        m_IsWinXpOrGreater = (System.Environment.OSVersion.Version.Major >= 6 _
                              OrElse _
                              (System.Environment.OSVersion.Version.Major >= 5 AndAlso _
                               System.Environment.OSVersion.Version.Minor >= 1))
        ' On older systems the control is made opaque, so WndProc must clear the background itself
        ' before each paint.
        If Not m_IsWinXpOrGreater Then
            ' remove Animation and Xp-Design, when running on older systems
            Me.SetStyle(ControlStyles.Opaque, True)
            ' UpdateStyles makes the changed style take effect.
            Me.UpdateStyles()
        End If
    End Sub

    ''' <summary>
    ''' Ensures, that correct design style for current operating system is used
    ''' </summary>
    ''' <param name="m">message to process</param>
    <CLSCompliant(False)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' This applies only on older systems: with Opaque set nothing erases the background, so it
        ' is cleared with BackColor before the base paint draws the buttons.
        If Not m_IsWinXpOrGreater Then
            Select Case m.Msg
                Case WM_PAINT
                    ' Make sure the painting goes to the right place
                    Dim g As Graphics = Graphics.FromHwnd(Me.Handle)
                    ' The Graphics comes from the window handle and is disposed right after, so no
                    ' device context is held between messages.
                    g.Clear(Me.BackColor)
                    g.Flush()
                    g.Dispose()
            End Select
        End If
        ' Every message, including WM_PAINT, still reaches the base handler; the clear only
        ' precedes it.
        MyBase.WndProc(m)
    End Sub

#End Region

End Class

''' <summary>
''' Collection class for toolbar buttons.
''' </summary>
Public Class CToolBarButtonCollection
    Inherits System.Collections.CollectionBase
    Implements IEnumerator

#Region "Events"
    Friend Event ButtonAdded(ByVal aButton As CToolBarButton)
    Friend Event ButtonChanged(ByVal aButton As CToolBarButton, ByVal aChangedEvent As CToolBarButton.ButtonChangedEvents)
    Friend Event ButtonRemoved(ByVal aIndex As Integer)
    Friend Event ButtonInserted(ByVal aButton As CToolBarButton)
#End Region

#Region "Attributes"
    ''' <summary>
    ''' contains the current item of the list.
    ''' </summary>
    Private m_curItem As CToolBarButton
#End Region

#Region "Properties"
    ''' <summary>
    ''' Get the item with the Name aKey.
    ''' </summary>
    ''' <value>Set a string.</value>
    ''' <returns>The item with the name</returns>
    ''' <param name="aKey">A string to identify the item</param>
    ''' <exception cref="ArgumentOutOfRangeException">If the item couldn't be found</exception>
    Default Public Overloads ReadOnly Property Item(ByVal aKey As String) As CToolBarButton
        Get
            ' This is a linear search returning the first button whose Key matches in a
            ' case-sensitive ordinal comparison. It also moves the shared enumeration cursor.
            Dim aButton As CToolBarButton
            For Each aButton In Me.List
                If aButton.Key.Equals(aKey) Then
                    m_curItem = aButton
                    Return Me.m_curItem
                End If
            Next
            ' An unknown key throws instead of returning Nothing; the message is taken from a
            ' default exception instance.
            Throw New ArgumentOutOfRangeException("aKey", aKey, New ArgumentOutOfRangeException().Message)
        End Get
    End Property

    ''' <summary>
    ''' Get the item with the Index aIndex.
    ''' </summary>
    ''' <value>Set an integer.</value>
    '''  <param name="aIndex">Index of the item</param>
    ''' <returns>The item with the Index</returns>
    Default Public Overloads ReadOnly Property Item(ByVal aIndex As Integer) As CToolBarButton
        Get
            ' Out-of-range indexes throw from the underlying list. Reading also moves the cursor
            ' used by MoveNext.
            Me.m_curItem = CType(Me.List.Item(aIndex), CToolBarButton)
            Return Me.m_curItem
        End Get
    End Property
#End Region

#Region "Subroutines and Functions"
    ''' <summary>
    ''' Adds a button
    ''' </summary>
    ''' <param name="aButton">The button adding to the collection</param>
    ''' <returns>The index of the button</returns>
    Public Function Add(ByVal aButton As CToolBarButton) As Integer
        Dim aIndex As Integer
        aIndex = Me.List.Add(aButton)
        ' Listeners see the button already in the list but still with its old Index.
        RaiseEvent ButtonAdded(aButton)
        ' Setting Index goes through ChangeButton. Since the list position already equals aIndex,
        ' nothing moves and only ButtonChanged is raised.
        aButton.Index = aIndex
        Me.m_curItem = aButton
        Return aIndex
    End Function

    ''' <summary>
    ''' Removes a button
    ''' </summary>
    ''' <param name="aValue">The button, which has to be removed</param>
    Public Sub Remove(ByVal aValue As CToolBarButton)
        ' This relies on Index matching the list position, because the button is located by its
        ' Index, not by reference.
        Me.RemoveAt(aValue.Index)
    End Sub

    ''' <summary>
    ''' Removes a button at a specified position
    ''' </summary>
    ''' <param name="aButtonIndex">The index, where the button has to be removed</param>
    Public Shadows Sub RemoveAt(ByVal aButtonIndex As Integer)
        ' The list is shifted first so that each decremented Index below already matches the
        ' button's new position and ChangeButton moves nothing. Example: removing index 1 from
        ' A,B,C leaves C at position 1 with Index 2, which is then set to 1.
        Me.List.RemoveAt(aButtonIndex)
        Dim i As Integer
        Dim aButton As CToolBarButton
        For i = aButtonIndex To Me.List.Count - 1
            aButton = CType(Me.List.Item(i), CToolBarButton)
            aButton.Index = aButton.Index - 1
        Next
        ' Listeners receive only the old index, because the button is already gone.
        RaiseEvent ButtonRemoved(aButtonIndex)
    End Sub

    ''' <summary>
    ''' Inserts a button at a specified position
    ''' </summary>
    ''' <param name="aButtonIndex">The index, where the button has to be inserted</param>
    ''' <param name="aButton">The button which has to be incerted</param>
    Public Sub Insert(ByVal aButtonIndex As Integer, ByVal aButton As CToolBarButton)
        Me.List.Insert(aButtonIndex, aButton)
        aButton.Index = aButtonIndex
        Dim i As Integer
        Dim aButton1 As CToolBarButton
        ' Later buttons are renumbered after the insertion, so each new Index already equals the
        ' button's position and ChangeButton only raises ButtonChanged.
        For i = aButtonIndex + 1 To Me.List.Count - 1
            aButton1 = CType(Me.List.Item(i), CToolBarButton)
            aButton1.Index = aButton1.Index + 1
        Next
        RaiseEvent ButtonInserted(aButton)
    End Sub

    ''' <summary>
    ''' Get the enumerator.
    ''' </summary>
    ''' <returns>The enumerator</returns>
    Public Shadows Function GetEnumerator() As System.Collections.IEnumerator
        ' The collection is its own enumerator with one shared cursor, so nested or simultaneous
        ' For Each loops over the same collection affect each other.
        Me.m_curItem = Nothing
        Return Me
    End Function

    Public Sub ChangeButton(ByVal button As CToolBarButton, ByVal changedEvent As CToolBarButton.ButtonChangedEvents)
        ' Only an IndexChanged event reorders the list; all other events are just forwarded.
        If changedEvent = CToolBarButton.ButtonChangedEvents.IndexChanged Then
            ' Check for a index change
            ' If change the list must be sorted
            Dim newIdx As Integer = button.Index
            ' IndexOf uses the Equals inherited from Object, so the button is found by reference.
            Dim oldIdx As Integer = Me.List.IndexOf(button)
            ' The button is inserted at its new position before the old entry is removed. When it
            ' moves toward the front, the old entry has shifted one place back, hence oldIdx + 1.
            ' Example: moving D from 3 to 1 in A,B,C,D gives A,D,B,C,D, and removing position 4
            ' then leaves A,D,B,C. When it moves toward the end, it is inserted one place further,
            ' because removing the earlier entry shifts it back by one.
            If newIdx <> oldIdx Then
                ' Index is changed
                ' Insert button at new position
                ' Remove button from original position
                If newIdx > oldIdx Then
                    Me.List.Insert(newIdx + 1, button)
                    Me.List.RemoveAt(oldIdx)
                Else
                    ' newIdx < oldIdx
                    Me.List.Insert(newIdx, button)
                    Me.List.RemoveAt(oldIdx + 1)
                End If
                ' Update the index entry of the button for all toolbar buttons
                Dim curItem As CToolBarButton = Nothing
                Dim i As Integer
                ' Every button is renumbered from its position. Each changed Index re-enters
                ' ChangeButton, which finds the position already matching and only raises
                ' ButtonChanged.
                For i = 0 To Me.List.Count - 1
                    curItem = CType(Me.List(i), CToolBarButton)
                    curItem.Index = i
                Next
            End If
        End If
        ' This is raised for every kind of change, after any reordering has finished.
        RaiseEvent ButtonChanged(button, changedEvent)
    End Sub
#End Region

#Region "IEnumertor Implemenation"
    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            ' Current is Nothing before the first MoveNext and after the end.
            Return Me.m_curItem
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        ' A Nothing cursor means start: the first call returns the first button, or False on an
        ' empty list.
        If Me.m_curItem Is Nothing Then
            If Me.List.Count = 0 Then
                Return False
            End If
            Me.m_curItem = CType(Me.List.Item(0), CToolBarButton)
            Return True
        End If
        ' The next button is found from the current button's Index, so Index must match the list
        ' positions for iteration to be correct.
        If Me.m_curItem.Index < (Me.List.Count - 1) Then
            Me.m_curItem = CType(Me.List.Item(Me.m_curItem.Index + 1), CToolBarButton)
            Return True
        End If
        ' At the end the cursor goes back to Nothing, so a further MoveNext starts again from the
        ' first button.
        Me.m_curItem = Nothing
        Return False
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        Me.m_curItem = Nothing
    End Sub

    Protected Overrides Sub OnClearComplete()
        ' Clear bypasses RemoveAt, so ButtonRemoved is not raised; only the cursor is reset here.
        Me.m_curItem = Nothing
        MyBase.OnClearComplete()
    End Sub
#End Region

End Class

''' <summary>
''' Simple button.
''' </summary>
Public Class CToolBarButton
    ' All properties are mapped to later combined button for the ToolBar (property of the base class)
    ' First Properties are the mapped from the ToolBarButton object
    ' the button gets a reference to its corresponding ToolBarButton object,
    ' if familary a object reference back to its corresponding toolbar button element object 
    ' must be spanned (this would possibly help to get rid of observer element in button collection
    ' itself but would require complete redesign of button collection management code ....

#Region "Attributes"
    ''' <summary>
    ''' contains the colleague's Enable status (True, if enabled)
    ''' </summary>
    Private m_Enabled As Boolean = True
    ''' <summary>
    ''' contains the icon of the button
    ''' </summary>
    Private m_Icon As Icon = Nothing
    ''' <summary>
    ''' contains the index of the button
    ''' </summary>
    Private m_Index As Integer = -1
    ''' <summary>
    ''' contains the key of the button
    ''' </summary>
    Private m_Key As String = ""
    ''' <summary>
    ''' indicates if the button is pushed
    ''' </summary>
    Private m_Pushed As Boolean = False
    ''' <summary>
    ''' indicates the style of the button
    ''' </summary>
    Private m_Style As ToolBarButtonStyle = ToolBarButtonStyle.PushButton
    ''' <summary>
    ''' contains the tooltip of the button
    ''' </summary>
    Private m_ToolTipText As String = ""
    ''' <summary>
    ''' contains the visbility of the button
    ''' </summary>
    Private m_Visible As Boolean = True
    ''' <summary>
    ''' Contains the dropdown popup menu entries
    ''' </summary>
    ''' <remarks>
    ''' the context menu owns the ownership of its assigned menu elements.
    ''' the contained MenuItems or any derived MenuItems, and responsing
    ''' event handler will be cleaned up automatic.
    ''' </remarks>
    Private m_DropDownMenu As ContextMenu

    ''' <summary>
    ''' Holds the reference to the mapped ToolBarButton object
    ''' (may possibly be removed when buttoncollection 
    ''' management is modified)
    ''' </summary>
    ''' <remarks>
    ''' Needed for faster menuitem assignment, needed to
    ''' handle the insertation of the mnuitems (deletion of the old
    ''' mneu itmes assigned to the button and assignement of new
    ''' menu items)
    ''' </remarks>
    Private m_SystemToolBarButton As System.Windows.Forms.ToolBarButton = Nothing

    ''' <summary>
    ''' index of the default menu item in the DropDownMenuItems collection
    ''' </summary>
    ''' <remarks>
    ''' holds the initialization value
    ''' needed for restore initial value in case button keeps the default menuitem
    ''' </remarks>
    Private m_DefaultDropDownMenuItemIndex As Integer = -1


#End Region

#Region "Properties"
    ''' <summary>
    ''' Enable property
    ''' </summary>
    ''' <value>Set a boolean.</value>
    Public Property Enabled() As Boolean
        Get
            Return Me.m_Enabled
        End Get
        Set(ByVal aEnabled As Boolean)
            ' Each setter notifies the owning collection only when the value really changes.
            If Me.m_Enabled <> aEnabled Then
                Me.m_Enabled = aEnabled
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.EnabledChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Icon property
    ''' </summary>
    ''' <value>Set a icon.</value>
    Public Property Icon() As Icon
        Get
            Return Me.m_Icon
        End Get
        Set(ByVal aIcon As Icon)
            ' Icons are compared by reference, so an equal but distinct Icon counts as a change.
            If Me.m_Icon Is aIcon Then Return
            Me.m_Icon = aIcon
            Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.IconChanged)
        End Set
    End Property

    ''' <summary>
    ''' Index property
    ''' </summary>
    ''' <value>Set a integer.</value>
    Public Property Index() As Integer
        Get
            Return Me.m_Index
        End Get
        Set(ByVal aIndex As Integer)
            If Me.m_Index <> aIndex Then
                Me.m_Index = aIndex
                ' Changing Index moves the button inside the owning collection's list through
                ' ChangeButton.
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.IndexChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Key property
    ''' </summary>
    ''' <value>Set a string.</value>
    Public Property Key() As String
        Get
            Return Me.m_Key
        End Get
        Set(ByVal aKey As String)
            If Me.m_Key <> aKey Then
                Me.m_Key = aKey
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.KeyChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pushed property
    ''' </summary>
    ''' <value>Set a boolean.</value>
    Public Property Pushed() As Boolean
        Get
            Return Me.m_Pushed
        End Get
        Set(ByVal aPushed As Boolean)
            If Me.m_Pushed <> aPushed Then
                Me.m_Pushed = aPushed
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.PushedChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Style property
    ''' </summary>
    ''' <value>Set a ToolbarButtonStyle.</value>
    Public Property Style() As ToolBarButtonStyle
        Get
            Return Me.m_Style
        End Get
        Set(ByVal aStyle As ToolBarButtonStyle)
            If Me.m_Style <> aStyle Then
                Me.m_Style = aStyle
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.StyleChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' ToolTipText property
    ''' </summary>
    ''' <value>Set a string.</value>
    Public Property ToolTipText() As String
        Get
            Return Me.m_ToolTipText
        End Get
        Set(ByVal aToolTipText As String)
            If Me.m_ToolTipText <> aToolTipText Then
                Me.m_ToolTipText = aToolTipText
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.ToolTipTextChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visible property
    ''' </summary>
    ''' <value>Set a boolean</value>
    Public Property Visible() As Boolean
        Get
            Return Me.m_Visible
        End Get
        Set(ByVal aVisible As Boolean)
            If Me.m_Visible <> aVisible Then
                Me.m_Visible = aVisible
                Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.VisibleChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' DropDownMenu property
    ''' </summary>
    ''' <value>Set a ContextMenu</value>
    ''' <remarks>
    ''' if the ownership for the menu will be set to null, 
    ''' all Elemnts of the menu and the menu itself will be cleared up.
    ''' it is assumed, that the menu has no further relevance for the
    ''' caller, and has therefore been cleared up also.
    ''' </remarks>
    Public Property DropDownMenu() As ContextMenu
        Get
            Return Me.m_DropDownMenu
        End Get
        Set(ByVal aContextMenu As ContextMenu)
            ' Clearing the menu disposes the old one and raises no DropDownMenuChanged.
            If aContextMenu Is Nothing Then
                If Not Me.m_DropDownMenu Is Nothing Then
                    Me.m_DropDownMenu.Dispose()
                End If
                ' both lines must be used for unbind the dropDownMenu
                Me.m_DropDownMenu = Nothing
            Else
                ' A menu equal to the current one is ignored. A different menu replaces the
                ' current one, and the previous menu is not disposed here.
                If Not aContextMenu.Equals(Me.m_DropDownMenu) Then
                    Me.m_DropDownMenu = aContextMenu
                    Me.m_toolbarButtons.ChangeButton(Me, ButtonChangedEvents.DropDownMenuChanged)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' system toolbar button property.
    ''' </summary>
    ''' <remarks>
    ''' This is the standard view used to make link to toolbar
    ''' </remarks>
    Public Property SystemToolBarButton() As System.Windows.Forms.ToolBarButton
        Get
            Return Me.m_SystemToolBarButton
        End Get
        Set(ByVal aSysToolBarButton As System.Windows.Forms.ToolBarButton)
            ' The value is stored without notifying the collection.
            Me.m_SystemToolBarButton = aSysToolBarButton
        End Set
    End Property

    ''' <summary>
    ''' the index of the default menu item in the DropDownMenuItems collection
    ''' </summary>
    ''' <remarks>
    ''' needed for restore initial value in case button keeps the default menuitem
    ''' </remarks>
    Public Property DefaultDropDownMenuItemIndex() As Integer
        Get
            Return Me.m_DefaultDropDownMenuItemIndex
        End Get
        Set(ByVal m_DefaultDropDownMenuItemIndex As Integer)
            ' The value is only stored; nothing here checks it against the menu items or notifies
            ' the collection.
            Me.m_DefaultDropDownMenuItemIndex = m_DefaultDropDownMenuItemIndex
        End Set
    End Property
#End Region

#Region "Subroutines and Functions"

    ''' <summary>
    ''' The values run from 0 in declaration order, from EnabledChanged = 0 through
    ''' DropDownMenuChanged = 8.
    ''' </summary>
    Public Enum ButtonChangedEvents
        EnabledChanged = 0
        IconChanged
        IndexChanged
        KeyChanged
        PushedChanged
        ToolTipTextChanged
        StyleChanged
        VisibleChanged
        DropDownMenuChanged
    End Enum


    ''' <summary>
    ''' Every setter calls ChangeButton on this collection, so it must not be Nothing once a
    ''' property changes.
    ''' </summary>
    Private m_toolbarButtons As CToolBarButtonCollection

    Public Sub New(ByVal toolbarButtons As CToolBarButtonCollection)
        Me.m_toolbarButtons = toolbarButtons
    End Sub

    ''' <summary>
    ''' This constructor is private so that every button is created with a collection.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region
End Class

End Namespace
