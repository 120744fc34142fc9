' Builds and sets up a user control that shows parameters in a C1FlexGrid. InitializeComponent
' creates a six-column grid with two fixed rows that fills the control, plus a set of hidden
' editor controls placed on the control and a resource image list. PostInitializeComponent must
' run after that. It stores the caller's context, fills the state and source icon maps, sizes the
' fonts, saves the editors' original images and prepares the grid between BeginInit and EndInit.
' It then optionally calls SetConfiguration, which maps configuration keys to colors, flags,
' column order and column visibility, and traces a warning for each key it cannot apply. The small
' property setters store a value only when it changes, and PreferredEditorHeight also recomputes
' PreferredCellHeight.
#Region "Imports"

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.ConstantsX
Imports MIDETRA.DTM.GUI.Interface.Remoting

Imports C1.Win.C1FlexGrid
Imports System.ComponentModel


Imports MIDETRA.DTM.Global.Tracing
Imports System.Drawing

#End Region 'Imports

''' <summary>User control that displays parameters in a grid.</summary>
Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl
    Implements IGUIDataControl

#Region "Instance Variables"

#End Region 'Instance Variables

#Region "Form Controls"

#End Region 'Form Controls

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(CSimpleParametersView))
        Me.gridParamView = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.BitListBox1 = New CBitListBox
        Me.CComboBox1 = New CComboBox
        Me.BitListBoxTemp = New CBitListBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.CTextBox1 = New CTextBox
        Me.CButton1 = New CButton
        Me.CExternControlFrame1 = New CExternControlFrame
        Me.CButton2 = New CButton
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.gridParamView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gridParamView
        '
        Me.gridParamView.AutoResize = False
        Me.gridParamView.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        Me.gridParamView.ColumnInfo = "6,0,0,0,0,85,Columns:0{Width:33;Caption:""BorderLeft*"";AllowEditing:False;}" & ChrW(9) & "1{Width:148;Caption:""Label*"";AllowEditing:False;DataType:System.String;}" & ChrW(9) & "2{Width:121;Name:""Value"";Caption:""Value*"";}" & ChrW(9) & "3{Width:40;Caption:""Unit*"";AllowEditing:False;}" & ChrW(9) & "4{Width:45;Caption:""Icon*"";AllowEditing:False;}" & ChrW(9) & "5{Width:34;Caption:""BorderRight*"";}" & ChrW(9)
        Me.gridParamView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridParamView.KeyActionTab = C1.Win.C1FlexGrid.KeyActionEnum.MoveDown
        Me.gridParamView.Location = New System.Drawing.Point(0, 0)
        Me.gridParamView.Name = "gridParamView"
        Me.gridParamView.Rows.Count = 4
        Me.gridParamView.Rows.DefaultSize = 17
        Me.gridParamView.Rows.Fixed = 2
        Me.gridParamView.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.gridParamView.Size = New System.Drawing.Size(648, 272)
        Me.gridParamView.StyleInfo = "Normal{Display:Stack;Font:Microsoft Sans Serif, 8.25pt;BackColor:Window;Margins:1, 1, 1, 1;Border:Flat,4,Control,Both;}" & ChrW(9) & "Alternate{}" & ChrW(9) & "Fixed{BackColor:Control;ForeColor:ControlText;}" & ChrW(9) & "Highlight{BackColor:Highlight;ForeColor:HighlightText;}" & ChrW(9) & "Focus{}" & ChrW(9) & "Editor{}" & ChrW(9) & "Search{BackColor:Highlight;ForeColor:HighlightText;}" & ChrW(9) & "Frozen{BackColor:Beige;}" & ChrW(9) & "NewRow{}" & ChrW(9) & "EmptyArea{BackColor:ControlDark;}" & ChrW(9) & "GrandTotal{BackColor:Black;ForeColor:White;}" & ChrW(9) & "Subtotal0{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9) & "Subtotal1{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9) & "Subtotal2{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9) & "Subtotal3{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9) & "Subtotal4{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9) & "Subtotal5{BackColor:ControlDarkDark;ForeColor:White;}" & ChrW(9)
        Me.gridParamView.TabIndex = 0
        Me.gridParamView.TabStop = False
        Me.gridParamView.Tree.Column = 1
        Me.gridParamView.Tree.LineColor = System.Drawing.Color.DimGray
        '
        'CheckBox1
        '
        Me.CheckBox1.BackColor = System.Drawing.SystemColors.Control
        Me.CheckBox1.Location = New System.Drawing.Point(352, 184)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(280, 20)
        Me.CheckBox1.TabIndex = 6
        Me.CheckBox1.TabStop = False
        Me.CheckBox1.Text = "CheckBox1"
        Me.CheckBox1.Visible = False
        '
        'BitListBox1
        '
        Me.BitListBox1.CheckOnClick = True
        Me.BitListBox1.IsEditable = True
        Me.BitListBox1.Location = New System.Drawing.Point(352, 96)
        Me.BitListBox1.Name = "BitListBox1"
        Me.BitListBox1.Size = New System.Drawing.Size(280, 49)
        Me.BitListBox1.TabIndex = 4
        Me.BitListBox1.TabStop = False
        Me.BitListBox1.ThreeDCheckBoxes = True
        Me.BitListBox1.Visible = False
        '
        'CComboBox1
        '
        Me.CComboBox1.BackColor = System.Drawing.SystemColors.Window
        Me.CComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CComboBox1.Location = New System.Drawing.Point(352, 216)
        Me.CComboBox1.Name = "CComboBox1"
        Me.CComboBox1.Size = New System.Drawing.Size(280, 21)
        Me.CComboBox1.TabIndex = 2
        Me.CComboBox1.TabStop = False
        Me.CComboBox1.Visible = False
        '
        'BitListBoxTemp
        '
        Me.BitListBoxTemp.CheckOnClick = True
        Me.BitListBoxTemp.IsEditable = True
        Me.BitListBoxTemp.Location = New System.Drawing.Point(64, 96)
        Me.BitListBoxTemp.Name = "BitListBoxTemp"
        Me.BitListBoxTemp.Size = New System.Drawing.Size(280, 49)
        Me.BitListBoxTemp.TabIndex = 5
        Me.BitListBoxTemp.TabStop = False
        Me.BitListBoxTemp.ThreeDCheckBoxes = True
        Me.BitListBoxTemp.Visible = False
        '
        'CTextBox1
        '
        Me.CTextBox1.Location = New System.Drawing.Point(352, 248)
        Me.CTextBox1.Name = "CTextBox1"
        Me.CTextBox1.Size = New System.Drawing.Size(280, 20)
        Me.CTextBox1.TabIndex = 1
        Me.CTextBox1.TabStop = False
        Me.CTextBox1.Text = ""
        Me.CTextBox1.Visible = False
        '
        'CButton1
        '
        Me.CButton1.FixedWidth = False
        Me.CButton1.FixedWidthAlignment = System.Windows.Forms.HorizontalAlignment.Right
        Me.CButton1.FixedWidthValue = 75
        Me.CButton1.Location = New System.Drawing.Point(352, 152)
        Me.CButton1.Name = "CButton1"
        Me.CButton1.Size = New System.Drawing.Size(280, 20)
        Me.CButton1.TabIndex = 3
        Me.CButton1.TabStop = False
        Me.CButton1.Text = "CButton1"
        Me.CButton1.Visible = False
        '
        'CExternControlFrame1
        '
        Me.CExternControlFrame1.BackColor = System.Drawing.SystemColors.Window
        Me.CExternControlFrame1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.CExternControlFrame1.ExternGUIControl = Nothing
        Me.CExternControlFrame1.Location = New System.Drawing.Point(64, 184)
        Me.CExternControlFrame1.Name = "CExternControlFrame1"
        Me.CExternControlFrame1.Size = New System.Drawing.Size(280, 20)
        Me.CExternControlFrame1.TabIndex = 7
        Me.CExternControlFrame1.TabStop = False
        Me.CExternControlFrame1.Visible = False
        '
        'CButton2
        '
        Me.CButton2.FixedWidth = True
        Me.CButton2.FixedWidthAlignment = System.Windows.Forms.HorizontalAlignment.Right
        Me.CButton2.FixedWidthValue = 80
        Me.CButton2.Image = CType(resources.GetObject("CButton2.Image"), System.Drawing.Image)
        Me.CButton2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CButton2.Location = New System.Drawing.Point(64, 152)
        Me.CButton2.Name = "CButton2"
        Me.CButton2.Size = New System.Drawing.Size(80, 20)
        Me.CButton2.TabIndex = 8
        Me.CButton2.TabStop = False
        Me.CButton2.Text = "CButton2"
        Me.CButton2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CButton2.Visible = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'CSimpleParametersView
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.CButton2)
        Me.Controls.Add(Me.CExternControlFrame1)
        Me.Controls.Add(Me.CButton1)
        Me.Controls.Add(Me.CTextBox1)
        Me.Controls.Add(Me.BitListBoxTemp)
        Me.Controls.Add(Me.CComboBox1)
        Me.Controls.Add(Me.BitListBox1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.gridParamView)
        Me.Name = "CSimpleParametersView"
        Me.Size = New System.Drawing.Size(648, 272)
        CType(Me.gridParamView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>Erzeugt ein 2D-Rechteck-Objekt, das die Größe der inneren Fläche aller Zellen festlegt und zurückgibt</summary>
    ''' <param name="aGrid">Das Grid, auf das das Rechteck bezogen ist</param>
    ''' <param name="aRow">Die Row-Nummer, auf die das Rechteck bezogen ist</param>
    ''' <param name="aCol">Die Col-Nummer, auf die das Rechteck bezogen ist</param>
    ''' <param name="aIncluding3dBorderWidth">Der Boolean, der angibt, ob die Border-Width des 3D-Rahmens in Berechnung einzubeziehen ist</param>
    ''' <returns>Ein Rechteck-Objekt, dass die Größe der Fläche angibt, die als "inner Size" einer Cell gesehen werden kann</returns>
    ''' <remarks>Die Größe wird als 2D-Rechteck dargestellt und berücksichtigt die Breite des Rahmens, die Cell-Zwischenraum und die 3D-Border-Breite</remarks>
    Private ReadOnly Property CellClientSize(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer, Optional ByVal aIncluding3dBorderWidth As Boolean = True) As System.Drawing.Size
        Get
            ' The inner size is the column width and row height, each reduced by the displayed
            ' border width and by twice the 3D half width. For example, with a column width of
            ' 121, a border width of 4 and the 3D option on, the width is 121 - 4 - 2*2 = 113.
            Dim lWidth, lHeight As Integer
            Dim i3dWidthHalf As Integer = 0
            ' When the 3D option is off, i3dWidthHalf stays 0 and only the border width is
            ' subtracted.
            If aIncluding3dBorderWidth = True Then
                'Whether to include the width of the cell border for
                'drawing a cell with the 3D-effect
                i3dWidthHalf = 2
            End If
            'The cell with is smaller by the width of the border, the cell
            'spacing and the 3D-effect
            lWidth = aGrid.Cols(aCol).Width - aGrid.GetCellStyleDisplay(aRow, aCol).Border.Width - i3dWidthHalf * 2
            ' The height uses the same reduction as the width. Nothing clamps the result, so a row
            ' no taller than the subtracted amount gives zero or a negative height.
            lHeight = aGrid.Rows(aRow).Height - aGrid.GetCellStyleDisplay(aRow, aCol).Border.Width - i3dWidthHalf * 2
            Return New System.Drawing.Size(lWidth, lHeight)
        End Get
    End Property
    ''' <summary>Gets or sets the width of the cell border.</summary>
    ''' <value>An <see cref="System.Int32" /> that represents the border width.</value>
    Public Property CellBorderWidth() As Integer
        Get
            Return m_CellBorderWidth
        End Get
        Set(ByVal Value As Integer)
            ' The setter only stores the new value and does nothing else. Also,
            ' PreferredCellHeight is not recomputed when this width changes.
            If m_CellBorderWidth <> Value Then
                m_CellBorderWidth = Value
            End If
        End Set
    End Property
    Private Property CellBorderColor() As Color
        Get
            Return m_CellBorderColor
        End Get
        Set(ByVal myBackcolor As Color)
            If m_CellBorderColor.Equals(myBackcolor) = False Then
                m_CellBorderColor = myBackcolor
            End If
        End Set
    End Property
    Private Property CellBorderDirection() As C1.Win.C1FlexGrid.BorderDirEnum
        Get
            Return m_CellBorderDirection
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.BorderDirEnum)
            If m_CellBorderDirection <> value Then
                m_CellBorderDirection = value
            End If
        End Set
    End Property
    Private Property LabelColumnAlign() As C1.Win.C1FlexGrid.TextAlignEnum
        Get
            Return m_LabelColumnAlign
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.TextAlignEnum)
            If m_LabelColumnAlign <> value Then
                m_LabelColumnAlign = value
            End If
        End Set
    End Property
    Private Property PreferredEditorHeight() As Integer
        Get
            Return m_PreferredEditorHeight
        End Get
        Set(ByVal value As Integer)
            If m_PreferredEditorHeight <> value Then
                m_PreferredEditorHeight = value
                ' The cell height is derived here and only when the editor height actually
                ' changes. For example, an editor height of 17 with CellBorderWidth 2 gives 19. If
                ' CellBorderWidth is set after this, PreferredCellHeight keeps the old sum.
                PreferredCellHeight = m_PreferredEditorHeight + CellBorderWidth
            End If
        End Set
    End Property
    Private Property PreferredCellHeight() As Integer
        Get
            Return m_PreferredCellHeight
        End Get
        Set(ByVal value As Integer)
            If m_PreferredCellHeight <> value Then
                m_PreferredCellHeight = value
            End If
        End Set
    End Property


    ''' <summary>Initializes the Control for usage as Navigation Node.</summary>
    ''' <param name="aOriginator">The Originator of the events.</param>
    ''' <param name="aNavigationNode">The Navigation Node data object.</param>
    ''' <param name="aUserLevel">The User Level to be considered.</param>
    ''' <param name="aStatusImageList">The <see cref="System.Collections.Hashtable" /> that contains the mapping of Parameter State and Status Icon.</param>
    ''' <param name="aSourceImageList">The <see cref="System.Collections.Hashtable" /> that contains the mapping of Parameter Source and Source Icon.</param>
    ''' <param name="aValueImageList">The <see cref="System.Collections.Hashtable" /> that contains the Value Icons.</param>
    ''' <param name="aConfigurationEntries">The <see cref="System.Collections.Hashtable" /> that contains the configuration entries.</param>
    Private Sub PostInitializeComponent(ByVal aOriginator As IGUINotification, _
                                        ByVal aNavigationNode As IGUINavigationNode, _
                                        ByVal aUserLevel As Integer, _
                                        ByVal aStatusImageList As Collections.Hashtable, _
                                        ByVal aSourceImageList As Collections.Hashtable, _
                                        ByVal aValueImageList As Collections.Hashtable, _
                                        ByVal aConfigurationEntries As Collections.Hashtable)
        ' SuspendLayout is paired with ResumeLayout(False) at the end, so the whole setup runs
        ' without intermediate layout passes.
        Me.SuspendLayout()
        'Set properties
        m_Originator = aOriginator
        ' These stored references are the control's context for later use. They are set before any
        ' grid work so that later steps can rely on them.
        m_NavigationNode = aNavigationNode
        m_UserLevel = aUserLevel

        'Assign the given images to enums
        'if image list can't be found, assign at least the COMPLETED icon to all states
        For Each lState As ParameterState In CEnumValues.GetValues(GetType(ParameterState))
            Dim StateIcon As Object = Nothing
            If (Not aStatusImageList Is Nothing) AndAlso aStatusImageList.Contains(lState) Then
                StateIcon = aStatusImageList.Item(lState)
            Else
                TraceLine("Could not get icon of state = " & lState.ToString, System.Reflection.MethodInfo.GetCurrentMethod(), ITracer.RTSeverity.warning)
                StateIcon = ImageList1.Images(0)
            End If
            m_StatusImageList.Add(lState, StateIcon)
        Next
        'Assign the given images to enums
        'if image list can't be found, assign at least the COMPLETED icon to all states
        For Each lSource As ParameterSource In CEnumValues.GetValues(GetType(ParameterSource))
            Dim SourceIcon As Object = Nothing
            If (Not aSourceImageList Is Nothing) AndAlso aSourceImageList.Contains(lSource) Then
                SourceIcon = aSourceImageList.Item(lSource)
            Else
                TraceLine("Could not get icon of source state = " & lSource.ToString, System.Reflection.MethodInfo.GetCurrentMethod(), ITracer.RTSeverity.warning)
                SourceIcon = ImageList1.Images(0)
            End If
            m_SourceImageList.Add(lSource, SourceIcon)
        Next

        ' The value icon table is stored exactly as given and may be Nothing. That case is checked
        ' below to hide the icon columns.
        m_ValueImageList = aValueImageList


        'Set Property Variables

        Me.CellBorderColor = Me.BackColor
        ' CellBorderColor copies BackColor here, before configuration is applied. A BACKCOLOR
        ' entry applied later by SetConfiguration therefore changes the control's back color but
        ' not the stored border color.
        Me.CellBorderDirection = C1.Win.C1FlexGrid.BorderDirEnum.Both

        ' Fonts are updated before heights, and both happen before the grid styles and columns are
        ' initialized further down.
        Me.UpdateComponentsFont()
        Me.UpdateComponentsHeight()

        'Save the original images of the value editing controls
        '(to be restored whenever they will be initialized)
        m_ComboButtonImage = CComboBox1.GetButtonImage
        ' The saved image is a new Bitmap built from the button image. Later changes to
        ' CButton2.Image therefore leave this saved original intact for restoring.
        m_ButtonExternControlImage = New Bitmap(Me.CButton2.Image)
        Me.ContextMenu = ContextMenu1

        'In order to give CButton1 and CButton2 the same color as CComboBox1
        'CComboBox1 has to be given this color (as first component of this view)
        CButton1.BackColor = Me.BackColor
        CButton2.BackColor = Me.BackColor
        Me.CExternControlFrame1.BorderStyle = BorderStyle.None

        ' Styles, columns and header texts are set inside BeginInit/EndInit so the grid applies
        ' the batch of changes together.
        If Not Me.gridParamView Is Nothing Then
            Me.gridParamView.BeginInit()

            Me.InitFlexGridStyles(Me.gridParamView)
            Me.InitFlexGridColumn(Me.gridParamView)
            Me.SetParameterGridTexts(Me.gridParamView)

            ' Without value icons, both icon columns are hidden. A COLUMN_VISIBLE configuration
            ' entry applied afterwards can make them visible again, because SetConfiguration runs
            ' later.
            If m_ValueImageList Is Nothing Then
                Me.gridParamView.Cols(CColumn.ValueIcon).Visible = False
                Me.gridParamView.Cols(CColumn.ParameterIcon).Visible = False
            End If

            ' Configuration is applied last, so its colors and column settings override the
            ' defaults set above. The application path argument is passed as Nothing.
            If Not aConfigurationEntries Is Nothing AndAlso _
                aConfigurationEntries.Count > 0 Then
                'Change the look of the component
                Me.SetConfiguration(aConfigurationEntries, Nothing)
            End If

            Me.gridParamView.EndInit()
        End If

        Me.ResumeLayout(False)
        ' The life state is set only after the whole setup has finished.
        m_State = LifeState.InitializedGrid
    End Sub

    ''' <summary>Sets the look of the grid which displays the parameters.
    ''' Parameters that control the look are listed in the configuration table.</summary>
    ''' <param name="aConfEntries">The Configuration Entries regarding the 'Parameter Grid'-section, based on 'Params'-table, 'Param_Common_Name'- and 'Param_Value'-columns</param>
    ''' <param name="applPath">The application path; not used.</param>
    Private Sub SetConfiguration(ByVal aConfEntries As Collections.Hashtable, _
                                 ByVal applPath As String)
        Dim lKey As String
        Dim lValue As String
        Dim lIsLoaded As Boolean
        Dim lTableName As String
        Dim lIsUnknownKey As Boolean

        ' Each key is handled on its own. The flags are reset for every key, so one bad entry does
        ' not stop or affect the others.
        For Each lKey In aConfEntries.Keys
            lValue = aConfEntries(lKey).ToString.Trim
            lIsLoaded = False
            lIsUnknownKey = False

            Select Case lKey
            Case "BACKCOLOR"
                Dim lBackcolor As System.Drawing.Color
                lBackcolor = CGUIHelpers.ColorFromConfiguration(lValue)
                ' ColorFromConfiguration returning an empty color means the value was not usable.
                ' The key then stays unloaded and is reported as having an unknown value.
                If Not lBackcolor.IsEmpty Then
                    Me.BackColor = lBackcolor
                    lIsLoaded = True
                End If
            Case "GRIDHEADER_BACKCOLOR"
                Dim lGridHeaderBackcolor As System.Drawing.Color
                lGridHeaderBackcolor = CGUIHelpers.ColorFromConfiguration(lValue)
                If Not lGridHeaderBackcolor.IsEmpty Then
                    m_GridHeaderBackcolor = lGridHeaderBackcolor
                    ' The header back color is both remembered and applied at once to the grid's
                    ' Fixed style, which covers the two fixed header rows.
                    gridParamView.Styles.Fixed.BackColor = lGridHeaderBackcolor
                    lIsLoaded = True
                End If
            Case "GRIDHEADER_FORECOLOR"
                Dim lGridHeaderForecolor As System.Drawing.Color
                lGridHeaderForecolor = CGUIHelpers.ColorFromConfiguration(lValue)
                If Not lGridHeaderForecolor.IsEmpty Then
                    gridParamView.Styles.Fixed.ForeColor = lGridHeaderForecolor
                    lIsLoaded = True
                End If
            Case "SEPARATOR_BACKCOLOR"
                Dim lSeparatorBackcolor As System.Drawing.Color
                lSeparatorBackcolor = CGUIHelpers.ColorFromConfiguration(lValue)
                If Not lSeparatorBackcolor.IsEmpty Then
                    ' The separator colors are only stored here and are not applied to any grid
                    ' style in this method.
                    m_SeparatorBackcolor = lSeparatorBackcolor
                    lIsLoaded = True
                End If
            Case "SEPARATOR_FORECOLOR"
                Dim lSeparatorForecolor As System.Drawing.Color
                lSeparatorForecolor = CGUIHelpers.ColorFromConfiguration(lValue)
                If Not lSeparatorForecolor.IsEmpty Then
                    m_SeparatorForecolor = lSeparatorForecolor
                    lIsLoaded = True
                End If
            Case "3D_VIEW"
                ' Only "True" or "False", in any letter case, is accepted. Any other text leaves
                ' m_3DView unchanged and is traced as an unknown value.
                If String.Compare(lValue, [Boolean].FalseString, True) = 0 _
                    Or String.Compare(lValue, [Boolean].TrueString, True) = 0 Then
                    m_3DView = Boolean.Parse(lValue)
                    lIsLoaded = True
                End If
                '==============================================================================================================================
                '== (1)Configuration of Column settings
            Case "COLUMN_ORDER"
                ' Items are split on commas without trimming, so a space next to a comma becomes
                ' part of the name passed to FromDTMCommonName.
                Dim parameterCommonNames() As String = lValue.Split(","c)
                Dim index As Integer
                Dim commonColName, controlName As String
                Dim actualCtrlIdx, requiredCtrlIdx As Integer

                Dim conversionErrorOccured As Boolean = False
                Dim leftIndex As Integer = gridParamView.Cols(CColumn.BorderLeft).Index

                'Move the column to the order in the theme file
                For Each commonColName In parameterCommonNames
                    ' The target position is the name's place in the list counted from just right
                    ' of BorderLeft. For example, with BorderLeft at index 0, the list
                    ' "Unit,Label" moves Unit to 1 and then Label to 2. Because IndexOf returns
                    ' the first match, a name listed twice gets the same target both times.
                    index = Array.IndexOf(parameterCommonNames, commonColName)
                    requiredCtrlIdx = index + leftIndex + 1
                    actualCtrlIdx = -1
                    controlName = CColumn.FromDTMCommonName(commonColName)

                    If (controlName <> String.Empty) Then
                        actualCtrlIdx = gridParamView.Cols(controlName).Index
                    End If

                    ' A name that maps to no column flags an error, but the loop continues, so the
                    ' columns that were found are still moved. The whole key is then traced as
                    ' having an unknown value.
                    If actualCtrlIdx < 0 Then
                        conversionErrorOccured = True
                    Else
                        If Not actualCtrlIdx = requiredCtrlIdx Then
                            gridParamView.Cols.Move(actualCtrlIdx, requiredCtrlIdx)
                        End If
                    End If
                Next commonColName
                If conversionErrorOccured = False Then
                    lIsLoaded = True
                End If

            Case "COLUMN_VISIBLE"
                Dim parameterCommonNames() As String = lValue.Split(","c)
                Dim commonColName, controlName As String
                Dim index As Integer
                Dim conversionErrorOccured As Boolean = False

                'Hide all columns first, only the listed DTM Common Names are made visible
                For Each col As Column In gridParamView.Cols
                    col.Visible = False
                Next col
                'Mark those columns as visible which are in this attribute
                For Each commonColName In parameterCommonNames
                    index = -1
                    controlName = CColumn.FromDTMCommonName(commonColName)

                    If (controlName <> String.Empty) Then
                        index = gridParamView.Cols(controlName).Index
                    End If

                    ' An unresolvable name leaves the other listed columns visible, but the key is
                    ' reported as not loaded.
                    If index < 0 Then
                        conversionErrorOccured = True
                    Else
                        gridParamView.Cols(index).Visible = True
                    End If
                Next commonColName
                If conversionErrorOccured = False Then
                    lIsLoaded = True
                End If

            Case "SPLITTER_BACKCOLOR"
                ' The key is accepted so that no warning is traced, but its value is not used.
                lIsLoaded = True
            Case "DISPLAY_CYCLIC_REFRESH_ICON"
                If String.Compare(lValue, [Boolean].FalseString, True) = 0 _
                Or String.Compare(lValue, [Boolean].TrueString, True) = 0 Then
                    ' This uses the same "True"/"False" check as 3D_VIEW. Other text keeps the
                    ' previous setting and is traced.
                    m_DisplayCyclicRefreshIcon = Boolean.Parse(lValue)
                    lIsLoaded = True
                End If

            Case "IGNORE_DISABLING"
                'This is defined in the specification, however, not implemented
                lIsLoaded = True

            Case Else
                ' Keys not handled above are marked unknown so that the trace below uses the
                ' "table has no column" message instead of the "unknown value" one.
                lIsUnknownKey = True
            End Select

            ' Each key that could not be applied produces exactly one warning. The message names
            ' the Params table, taken from the TableNames enum, and the offending key.
            If lIsLoaded = False Then
                lTableName = [Enum].GetName(GetType(TableNames), TableNames.Params)
                If lIsUnknownKey = True Then
                    'TABLE <0> has no column <1>
                    TraceLine(String.Format(CGUIMessages.Item(CGUIMessages.Keys.TableHasNoColumn), _
                                            lTableName, lKey), _
                              System.Reflection.MethodInfo.GetCurrentMethod(), _
                              ITracer.RTSeverity.warning)
                Else
                    'Column <1> of table <0> has unknown value
                    TraceLine(String.Format(CGUIMessages.Item(CGUIMessages.Keys.TableHasUnknownValue), _
                                            lTableName, lKey), _
                              System.Reflection.MethodInfo.GetCurrentMethod(), _
                              ITracer.RTSeverity.warning)
                End If
            End If
        Next
    End Sub

End Class
