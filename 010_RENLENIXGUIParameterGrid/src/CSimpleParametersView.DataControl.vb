' Part of CSimpleParametersView that implements IGUIDataControl and drives the button cells and
' keyboard handling of the grid gridParamView. CButton1 runs a parameter action through
' m_Originator. CButton2 toggles an external editor for the current parameter: m_Originator
' creates it, CExternControlFrame1 hosts it, and it is edited in the row directly below the
' parameter row, which m_CellExternControlRow tracks. That field must be Nothing for an open to
' proceed, and it is cleared when the row is removed, either after a successful close or when the
' hosted control is disposed. Locked, CommunicationSet, Language and ShowInvisibleParameter each
' store a value, react only when it changes, and raise a matching event.
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports C1.Win.C1FlexGrid
Imports System.Reflection


Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl
    Implements IGUIDataControl

#Region "CExternControlFrame"

    ' Container, damit das externe Control nach rechts Table mit Ellipse

    ' Auf das integrierte externe UserControl reagieren
    Private Sub CExternControlFrame1_ExternControlDisposed() Handles CExternControlFrame1.ExternControlDisposed
        ' The frame raises this after the hosted control is disposed and the frame has been
        ' emptied; the grid row and edit state are cleaned up from here.
        FinishEditAndRemoveRowOfExternControl()
    End Sub

#End Region

#Region "Button"
    ''' <summary>
    ''' Shows the wait cursor while m_Originator builds the control from the parameter's
    ''' external-control description. Any exception is traced and shown as a message, and the result
    ''' is Nothing, which OpenExternControl treats as "do not open". Finally restores the cursor on
    ''' both paths.
    ''' </summary>
    Private Function GetExternGUIControl(ByVal aParameter As IGUIParameter) As IGUIDataControl
        Dim saveCursor As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            Return m_Originator.CreateExternalControl(aParameter.GetExternalControl())
        Catch ex As Exception
            Dim lMethod As MethodBase = MethodBase.GetCurrentMethod
            TraceException(ex, lMethod)
            Message(ex.Message, lMethod)
            Return Nothing
        Finally
            Cursor.Current = saveCursor
        End Try
    End Function

    ' Click auf Taster für Parameteraktion
    Private Sub CButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CButton1.Click
        Dim lGUIParameter As IGUIParameter
        Dim lRow As Integer

        lRow = gridParamView.Row
        ' A row without a parameter, either directly or through its button row, ends the click
        ' with nothing done.
        lGUIParameter = GetParameterOfRowOrButtonRow(gridParamView, lRow)
        If lGUIParameter Is Nothing Then
            Exit Sub
        End If

        ' Only a successful action records the row in m_RowOfParameterAction and ends editing
        ' without cancelling it.
        If m_Originator.DoParameterAction(lGUIParameter) Then
            ' zur Sicherheit auch das Editieren beenden
            m_RowOfParameterAction = lRow
            gridParamView.FinishEditing(False)
        End If

    End Sub

    ' Click auf Taster für Extern Control oeffnen, schliessen
    Private Sub CButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CButton2.Click

        ' If an external-control row is open, the click closes it; otherwise it opens one for the
        ' current row.
        If IsVisibleAnyExternControlRow() Then
            CloseExternControl()
        Else
            OpenExternControl()
        End If

    End Sub

    ' Button als Open/Close halten
    Private Sub SetButtonExternControl(ByVal aExternControlOpened As Boolean, ByVal aRow As Integer, ByVal aCol As Integer)
        ' The old cell image is read before it is replaced so that it can be disposed afterwards.
        Dim lOldImage As Image = gridParamView.GetCellImage(aRow, aCol)
        If aExternControlOpened Then
            ' The opened state shows a vertically flipped copy of the button image together with
            ' the close text. This copy belongs to the cell and is disposed on the next switch.
            Dim lImage As Bitmap = New Bitmap(m_ButtonExternControlImage)
            lImage.RotateFlip(RotateFlipType.RotateNoneFlipY)
            gridParamView.SetCellImage(aRow, aCol, lImage)
            gridParamView(aRow, aCol) = m_LanguageTexts.ParBtnClose
        Else
            gridParamView.SetCellImage(aRow, aCol, m_ButtonExternControlImage)
            gridParamView(aRow, aCol) = m_LanguageTexts.ParBtnOpen
        End If
        ' Only images created in this method are disposed. m_ButtonExternControlImage and
        ' m_ComboButtonImage are kept because they are set again on later calls.
        If lOldImage IsNot Nothing AndAlso lOldImage IsNot m_ButtonExternControlImage AndAlso lOldImage IsNot m_ComboButtonImage Then
            lOldImage.Dispose()
        End If
    End Sub

    ' Extern Control oeffnen
    Private Sub OpenExternControl()
        Dim lGUIParameter As IGUIParameter = GetParameterOfRow(gridParamView, gridParamView.Row)
        ' Only one external control can be open at a time; while m_CellExternControlRow is set, a
        ' second open is refused.
        If lGUIParameter Is Nothing OrElse Not m_CellExternControlRow Is Nothing Then
            Exit Sub
        End If
        Dim lIGUIControl As IGUIDataControl = GetExternGUIControl(lGUIParameter)
        If lIGUIControl Is Nothing Then
            Exit Sub
        End If
        CExternControlFrame1.ExternGUIControl = lIGUIControl
        If Not lIGUIControl.FormControl Is Nothing Then
            ' Keeps the frame's current width and takes the hosted control's height.
            CExternControlFrame1.ClientSize = New Drawing.Size(CExternControlFrame1.ClientSize.Width, lIGUIControl.FormControl.Height)
        End If

        ' Die Zeile nach der ActivateButtonRow ist undefiniert! Also schnell auf eine sinnvolle setzen.
        m_CellExternControlRow = gridParamView.Rows(gridParamView.Row + 1)
        ' The row directly below the current parameter row becomes the editor row. Its height is
        ' the frame height plus the border width of its display style. For example, a 120-pixel
        ' frame with a 1-pixel border gives a 121-pixel row.
        m_CellExternControlRow.Height = CExternControlFrame1.Height + m_CellExternControlRow.StyleDisplay.Border.Width
        m_CellExternControlRow.Visible = True
        ' Index of the Value column; it serves both the editor row and the button cell above it.
        Dim lColumn As Integer = gridParamView.Cols(CColumn.Value).Index
        ' Editing this cell is what brings the frame into the grid. The button switches to Close
        ' only if the grid's editor afterwards really is the frame.
        gridParamView.StartEditing(m_CellExternControlRow.Index, lColumn)
        If gridParamView.Editor Is CExternControlFrame1 Then
            ' The button cell is the row above the editor row, that is, the parameter row.
            SetButtonExternControl(True, m_CellExternControlRow.Index - 1, lColumn)
        End If

        ' Im Editor fehlt das Hintergrundbild, weil kein Zugriff auf Handle möglich, deshalb aus Grid bedienen
        SetCellExternControlImage(CExternControlFrame1, gridParamView, m_CellExternControlRow.Index, lColumn, False)
    End Sub

    ' Extern Control Zeile wegräumen
    Private Sub FinishEditAndRemoveRowOfExternControl()
        Dim lColumn As Integer = gridParamView.Cols(CColumn.Value).Index
        If IsVisibleAnyExternControlRow() Then
            ' Editing is finished only while an editor is active; the cleanup below runs either
            ' way.
            If Not gridParamView.Editor Is Nothing Then
                gridParamView.FinishEditing()
            End If
            ' Parameter auch ohne FinishEditing setzen, weil beim open/close nach dem 
            ' ClickButtonAsync der Wert ueberschrieben wird
            Dim lGUIParameter As IGUIParameter = GetParameterOfRow(gridParamView, m_CellExternControlRow.Index - 1)
            If Not lGUIParameter Is Nothing Then
                m_Originator.EditParameter(lGUIParameter, lGUIParameter.Value)
            End If
            ' Hiding the row, resetting the button and clearing m_CellExternControlRow together
            ' allow OpenExternControl to open a row again.
            m_CellExternControlRow.Visible = False
            SetButtonExternControl(False, m_CellExternControlRow.Index - 1, lColumn)
            m_CellExternControlRow = Nothing
        End If
        ' Runs even when no external row was open. Every row whose parameter has the BITLIST style
        ' gets its Value cell refreshed.
        For Each lRow As Row In gridParamView.Rows
            Dim lGUIParameter As IGUIParameter = GetParameterOfRow(gridParamView, lRow.Index)
            If Not lGUIParameter Is Nothing _
              AndAlso lGUIParameter.Style = ParameterStyle.BITLIST Then
                UpdateCellBitList(lGUIParameter, gridParamView, lRow.Index, lColumn)
            End If
        Next lRow
    End Sub

    ' Extern Control schliessen
    Private Sub CloseExternControl()
        ' lOk starts as False, so if Close throws, the row stays open.
        Dim lOk As Boolean
        If IsVisibleAnyExternControlRow() Then

            Dim lIGUIControl As IGUIDataControl = CExternControlFrame1.ExternGUIControl
            Dim saveCursor As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor

            Try
                ' The hosted control's Close result decides whether the row may be removed.
                lOk = lIGUIControl.Close
            Catch ex As Exception
                Dim lMethod As MethodBase = MethodBase.GetCurrentMethod
                TraceException(ex, lMethod)
                Message(ex.Message, lMethod)
            Finally
                Cursor.Current = saveCursor
            End Try

            ' The row is removed only when Close succeeded and the grid still has an active
            ' editor.
            If lOk Then ' Close controlliert lokales Editieren ab
                If Not gridParamView.Editor Is Nothing Then
                    FinishEditAndRemoveRowOfExternControl()
                End If
            End If
        End If
    End Sub
#End Region

#Region "Keys"
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As Keys) As Boolean
        ' Enter first tries SelectNextControl, except on an external-control row, where it goes to
        ' the base key processing. If SelectNextControl returns False, Enter also falls through to
        ' the base.
        Dim lIsExternControlRow As Boolean = IsVisibleExternControlRow(gridParamView, gridParamView.Row)
        If keyData = Keys.Enter And Not lIsExternControlRow Then
            If SelectNextControl(True) Then
                Return True
            End If
        ElseIf keyData = Keys.F1 Then
            ' F1 always shows popup help for the grid and is consumed.
            ShowPopupHelp(gridParamView)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Function ProcessTabKey(ByVal forward As Boolean) As Boolean
        ' On an external-control row, the base Tab handling runs first and SelectNextControl is
        ' tried second. On any other row the order is reversed.
        If IsVisibleExternControlRow(gridParamView, gridParamView.Row) Then
            If MyBase.ProcessTabKey(forward) Then
                Return True
            End If
            If SelectNextControl(forward) Then
                Return True
            End If
            Return False
        End If
        If SelectNextControl(forward) Then
            Return True
        End If
        Return MyBase.ProcessTabKey(forward)
    End Function
#End Region

#Region "IGUIDataControl"

    Public ReadOnly Property IsExternal() As Boolean Implements IGUIDataControl.IsExternal
        Get
            Return False
        End Get
    End Property

#Region "Communication / Save / Language"
    'FUNCTION : Close
    '
    '''<summary>
    '''Close-function of interface c1.Common.IC1Closeable
    '''</summary>	
    '''<returns>Returns true if the close state can be reached.</returns>
    Public Function Close() As Boolean Implements IGUIDataControl.Close

        ' Without an open external row the view always reports that it can close. With one, the
        ' hosted control's Close result decides, and a frame without a control counts as closable.
        Dim lRetValue As Boolean = True

        If IsVisibleAnyExternControlRow() Then
            'Get GUIControl associated to extern control
            Dim lExternGUIControl As IGUIDataControl = CExternControlFrame1.ExternGUIControl
            If lExternGUIControl IsNot Nothing Then
                'Close extern GUIControl
                lRetValue = lExternGUIControl.Close
            End If
        End If

        If lRetValue Then
            Return True
        Else
            Return False
        End If

    End Function

    Public ReadOnly Property FormControl() As Windows.Forms.Control Implements IGUIDataControl.FormControl
        Get
            ' The view itself is the control a host embeds.
            Return Me
        End Get
    End Property

    Public Sub SetLanguage(ByVal astrLanguage As String) Implements IGUIDataControl.SetLanguage
        ' Only stores the string; texts are retranslated through the Language property and
        ' OnLanguage, not here.
        m_LanguageStr = astrLanguage
    End Sub

    Public Function UpdateData(ByVal aAction As MIDETRA.DTM.GUI.Interface.UpdateDataAction) As Boolean Implements IGUIDataControl.UpdateData

        ' Accepts every update action, does nothing and reports success.
        Return True
    End Function
#End Region

#End Region

#Region "Events"

#Region "Certain"

    ' BackColor auch ins Grid weitergeben
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
            ' Setting BackColor before the grid exists only changes the control's own color.
            If gridParamView Is Nothing Then
                Return
            End If
            gridParamView.BackColor = Value
            ' The empty area is recolored too, so the space below the last row matches the
            ' control.
            gridParamView.Styles.EmptyArea.BackColor = Value
        End Set
    End Property

#Region "Locked"

#Region "Members"
#End Region

#Region "Properties"
    <System.ComponentModel.DefaultValue(True)> Public Property Locked() As Boolean
        Get
            Return m_GUILocked
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning the current value does nothing; only a real change runs OnLocked and
            ' raises LockedChanged.
            If m_GUILocked <> Value Then
                m_GUILocked = Value
                OnLocked(New EventArgs)
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    Protected Overridable Sub OnLocked(ByVal e As EventArgs)
        If Not gridParamView.Editor Is Nothing Then
            ' An active editor is enabled or disabled to match the lock, and the grid is repainted
            ' in both cases.
            gridParamView.Editor.Enabled = Not m_GUILocked
        End If
        gridParamView.Invalidate()
        ' Event auslösen
        RaiseEvent LockedChanged(Me, e)
    End Sub
#End Region

#End Region

#Region "CommunicationSet"

#Region "Members"
#End Region

#Region "Properties"
    <System.ComponentModel.DefaultValue(True)> Public Property CommunicationSet() As Boolean
        Get
            Return m_CommunicationSet
        End Get
        Set(ByVal Value As Boolean)
            ' As with Locked, only a change reaches OnCommunicationSet.
            If m_CommunicationSet <> Value Then
                m_CommunicationSet = Value
                OnCommunicationSet(New EventArgs)
            End If
        End Set
    End Property

#End Region

#Region "Methods"
    Protected Overridable Sub OnCommunicationSet(ByVal e As EventArgs)
        UpdateNodeItems()
        ' After UpdateNodeItems, an open external control is asked to refresh its locks.
        If IsVisibleAnyExternControlRow() Then ' Open bedingt Close, Close broadcast SetCommunication(True)
            Dim lIGUIControl As IGUIDataControl = CExternControlFrame1.ExternGUIControl
            lIGUIControl.UpdateData(UpdateDataAction.UpdateLocks)
        End If
        ' Event auslösen
        RaiseEvent CommunicationSetChanged(Me, e)
    End Sub
#End Region

#End Region

#Region "Language"

#Region "Members"
#End Region

#Region "Properties"
    Public Property Language() As Integer
        Get
            Return m_LanguageId
        End Get
        Set(ByVal Value As Integer)
            If m_LanguageId <> Value Then
                m_LanguageId = Value
                ' Callout CultureInfo.ThreeLetterISOLanguageName mit statischer System.Globalization.CultureInfo() responsetime 200ms, ganz clever;-(
                m_LanguageStr = New Globalization.CultureInfo(Value).ThreeLetterISOLanguageName
                ' The language string is set before OnLanguage, so the text update already sees
                ' the new value.
                OnLanguage(New EventArgs)
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    Protected Overridable Sub OnLanguage(ByVal e As EventArgs)
        ' Texte übersetzen
        SetLanguage()
        ' Event auslösen
        RaiseEvent LanguageChanged(Me, e)
    End Sub
#End Region
#End Region

#Region "ShowInvisibleParameter"

#Region "Members"
#End Region

#Region "Properties"
    <System.ComponentModel.DefaultValue(False)> Public Property ShowInvisibleParameter() As Boolean
        Get
            Return m_ShowInvisibleParameter
        End Get
        Set(ByVal Value As Boolean)
            If m_ShowInvisibleParameter <> Value Then
                m_ShowInvisibleParameter = Value
                OnShowInvisibleParameter(New EventArgs)
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    Protected Overridable Sub OnShowInvisibleParameter(ByVal e As EventArgs)
        ' Baum auffrischen
        UpdateNodeItems()
        ' Event auslösen
        RaiseEvent ShowInvisibleParameterChanged(Me, e)
    End Sub
#End Region
#End Region

#End Region

#Region "Interne Eigenschaften"

    Private Enum AutoResizeGrid As Integer
        None = 0
        OnceAfterShown = 1
        Always = 2
    End Enum

    Private Structure ContextMenuValues
        Public Help As String
        Public DefaultValue As String
        Public PersistentValue As String
        Public RangeCount As Integer
        Public RangeMinValue As String
        Public RangeMaxValue As String
        Public RangeMinValues() As String
        Public RangeMaxValues() As String
    End Structure

    Private Structure EditorGridBounds
        Public Row As Integer
        Public Col As Integer
        Public Bounds As Rectangle
    End Structure

    Private Class GridUserData
        Public ToolTipText As String
        Public ToolTipTextEx As Hashtable
        Public IsEditable As Boolean
        Public StatusIconToolTip As String
    End Class

    Private Structure LanguageTexts
        Public ParCntMnHelp As String
        Public ParCntMnDefault As String
        Public ParCntMnPersistent As String
        Public ParCntMnRange As String
        Public ParCntMnMin As String
        Public ParCntMnMax As String
        Public ParStateChanged As String
        Public ParStateInsecure As String
        Public ParStateInvalidErr As String
        Public ParStateRangeErr As String
        Public ParStateComErr As String
        Public ParStateDeviceErr As String
        Public ParStateConfValidationErr As String
        Public ParStateDevAnyErr As String
        Public ParStateInvSelectErr As String
        Public ParBtnOpen As String
        Public ParBtnClose As String
        Public ParBtnAction As String
        Public ParBtnExecute As String
    End Structure

    Private Enum LifeState As Integer
        None = 0
        InitializedGrid = 1
        Loaded = 2
        FirstLayoutAfterLoaded = 3
        ColumnsResized = 4
    End Enum

    ''' <summary>
    ''' Row kinds in the grid; the external editor occupies a row below its parameter row.
    ''' </summary>
    Private Enum RowType As Integer
        Parameter = 0
        Separator = 1
        Control = 2
        Button = 3
    End Enum

    Private Enum UpdateMode As Integer
        All = 0
        OnlyLanguage = 1
        OnlyStates = 2
    End Enum

    ' Extern Control Zeile; Nothing = Zeile ungueltig
    ' Standardvorgehensweise: Bei Gueltigkeit nach Bedarf Zeile einfach löschen oder verstecken
    ' Positive Heuristik: Bei Gültigkeit nach Bedarf erzeugen und sichtbar machen, bei Ungültigkeit löschen oder verstecken
    ' Negative Heuristik: Bei Gueltigkeit nach Bedarf erzeugen, nie löschen und niemals verstecken, bei Ungültigkeit Inhalte löschen
    ' Zeile des Parameteraktionsereignis, zum Kennzeichnen für setCmd nachdem DoParameterAction -> true
#End Region

#End Region

End Class
