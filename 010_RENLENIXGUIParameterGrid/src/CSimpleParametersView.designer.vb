Option Strict Off
Option Explicit On 

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI
Imports C1.Win.C1FlexGrid

Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl
    Implements IGUIDataControl

    Friend WithEvents gridParamView As C1.Win.C1FlexGrid.C1FlexGrid
    Public Event LanguageChanged As System.EventHandler
    Public Event ShowInvisibleParameterChanged As System.EventHandler
    Public Event CommunicationSetChanged As System.EventHandler
    Public Event LockedChanged As System.EventHandler
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents BitListBox1 As RENLENIX.GUI.ParameterGrid.CBitListBox
    Friend WithEvents CComboBox1 As RENLENIX.GUI.ParameterGrid.CComboBox
    Friend WithEvents BitListBoxTemp As RENLENIX.GUI.ParameterGrid.CBitListBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents CTextBox1 As RENLENIX.GUI.ParameterGrid.CTextBox
    Friend WithEvents CButton1 As RENLENIX.GUI.ParameterGrid.CButton
    Friend WithEvents CExternControlFrame1 As RENLENIX.GUI.ParameterGrid.CExternControlFrame
    Friend WithEvents CButton2 As RENLENIX.GUI.ParameterGrid.CButton
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    Private components As System.ComponentModel.IContainer

    Private Const ROW_BORDER As Integer = 0
    Private Const ROW_HEADER As Integer = 1
    Private Const m_ownerDraw3DBorder As Integer = 2

    Private m_CellBorderWidth As Integer = 5
    Private m_GridBorderWidth As Integer = 0
    Private m_ColumnMinWidth As Integer = 40
    Private m_PreferredEditorHeight As Integer = 20
    Private m_PreferredCellHeight As Integer = m_PreferredEditorHeight + m_CellBorderWidth
    Private m_GridHeaderBackcolor As System.Drawing.Color = System.Drawing.Color.Empty
    Private m_SeparatorBackcolor As System.Drawing.Color = System.Drawing.Color.Empty
    Private m_SeparatorForecolor As System.Drawing.Color = System.Drawing.Color.Empty
    Private m_CellBorderColor As System.Drawing.Color
    Private m_CellBorderDirection As C1.Win.C1FlexGrid.BorderDirEnum
    Private m_LabelColumnAlign As C1.Win.C1FlexGrid.TextAlignEnum = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
    Private m_3DView As Boolean = True
    Private m_ColHeaderLabel As String = "Label"
    Private m_ColHeaderValue As String = "Value"
    Private m_ColHeaderUnit As String = "Unit"
    Private m_ColHeaderIcon As String = "Icon"
    Private m_ColHeaderSourceIcon As String = "SourceIcon"
    Private m_ColHeaderStateIcon As String = "StateIcon"
    Private m_ColHeaderValueIcon As String = "ValueIcon"
    Private m_ColHeaderParameterIcon As String = "ParameterIcon"
    Private m_ColWidthBorderLeft As String = "20"
    Private m_ColWidthLabel As String = "35%"
    Private m_ColWidthValue As String = "45%"
    Private m_ColWidthUnit As String = "20%"
    Private m_ColWidthIcon As String = "40"
    Private m_ColWidthSourceIcon As String = "40"
    Private m_ColWidthStateIcon As String = "40"
    Private m_ColWidthValueIcon As String = "40"
    Private m_ColWidthParameterIcon As String = "40"
    Private m_ColWidthName As String = "45"
    Private m_ColWidthIndex As String = "45"
    Private m_ColWidthElement As String = "55"
    Private m_ColWidthBorderRight As String = "20"
    Private m_AutoResizeGrid As CSimpleParametersView.AutoResizeGrid = CSimpleParametersView.AutoResizeGrid.OnceAfterShown
    Private m_State As CSimpleParametersView.LifeState
    Private m_MouseRow As Integer = -1
    Private m_ComboButtonImage As System.Drawing.Image
    Private m_ButtonExternControlImage As System.Drawing.Image
    Private m_VisualStyles As Boolean = False
    Private m_NodeItems As System.Collections.ArrayList
    Private m_Originator As IGUINotification
    Private m_NavigationNode As IGUINavigationNode
    Private m_UserLevel As Integer
    Private m_StatusImageList As System.Collections.Hashtable = New System.Collections.Hashtable
    Private m_SourceImageList As System.Collections.Hashtable = New System.Collections.Hashtable
    Private m_ValueImageList As System.Collections.Hashtable
    Private m_GUILocked As Boolean
    Private m_CommunicationSet As Boolean
    Private m_LanguageId As Integer
    Private m_LanguageStr As String
    Private m_ShowInvisibleParameter As Boolean
    Private m_LanguageTexts As CSimpleParametersView.LanguageTexts
    Private m_CellExternControlRow As C1.Win.C1FlexGrid.Row
    Private m_ContextMenuValues As CSimpleParametersView.ContextMenuValues
    Private m_RowOfSetChangedParameter As Integer = -1
    Private m_CyclicRefreshActive As Boolean
    Private m_DisplayCyclicRefreshIcon As Boolean
    Private m_RowOfParameterAction As Integer = -1
    Private m_ParentDock As System.Windows.Forms.DockStyle = System.Windows.Forms.DockStyle.None

    Public Sub New(ByVal aOriginator As IGUINotification, ByVal aNavigationNode As IGUINavigationNode, ByVal aUserLevel As Integer, ByVal aStatusImageList As System.Collections.Hashtable, ByVal aSourceImageList As System.Collections.Hashtable, ByVal aValueImageList As System.Collections.Hashtable, ByVal aConfigurationEntries As System.Collections.Hashtable)
        MyBase.New()

        InitializeComponent()
        CBlankImages.Supply(Me.ImageList1, 1)
        If Me.CButton2.Image Is Nothing Then Me.CButton2.Image = CBlankImages.Blank(Me.ImageList1.ImageSize)

        PostInitializeComponent(aOriginator, aNavigationNode, aUserLevel, aStatusImageList, aSourceImageList, aValueImageList, aConfigurationEntries)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            DisposeMyObjects()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
