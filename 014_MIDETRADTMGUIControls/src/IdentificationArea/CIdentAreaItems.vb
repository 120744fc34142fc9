' Holds the designer-editable settings of the identification bar: a line's label, text and
' tooltip; the block of three lines with one label column and a margin; a picture with its link;
' and the column's width and alignment. Every setter stores the value and raises its Friend event
' only when the value changes. CIdentAreaInformation relays the events of its lines and column
' with an index (1 to 3 for lines, 1 for the column), and CIdentArea handles these to update its
' labels. The expandable converter lets a property grid open each object.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface
Imports System.Drawing
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing

Namespace IdentificationArea
	<TypeConverter(GetType(ExpandableObjectConverter))> _
	Public Class CIdentAreaLine
		Friend Event LabelChanged()
		Friend Event TextChanged()
		Friend Event ToolTipTextChanged()

		''' <summary>
		''' Keep these constants equal to the DefaultValue attributes, since the designer does not
		''' serialize a value that equals its DefaultValue.
		''' </summary>
		Const DEFAULT_LABEL As String = "Label"
		Const DEFAULT_TEXT As String = "Text"
		Const DEFAULT_TOOLTIPTEXT As String = ""

		Private m_Label As String = DEFAULT_LABEL
		Private m_Text As String = DEFAULT_TEXT
		Private m_ToolTipText As String = DEFAULT_TOOLTIPTEXT

		<DefaultValue(CIdentAreaLine.DEFAULT_LABEL)> _
		Public Property Label() As String
			Get
				Return m_Label
			End Get
			Set(ByVal Value As String)
				' VB string comparison treats Nothing and "" as equal, so switching between them
				' stores nothing and raises no event; the same holds for the two setters below.
				If (m_Label <> Value) Then
					m_Label = Value
					RaiseEvent LabelChanged()
				End If
			End Set
		End Property

		<DefaultValue(CIdentAreaLine.DEFAULT_TEXT)> _
		Public Property Text() As String
			Get
				Return m_Text
			End Get
			Set(ByVal Value As String)
				If (m_Text <> Value) Then
					m_Text = Value
					RaiseEvent TextChanged()
				End If
			End Set
		End Property

		<DefaultValue(CIdentAreaLine.DEFAULT_TOOLTIPTEXT)> _
		Public Property ToolTipText() As String
			Get
				Return m_ToolTipText
			End Get
			Set(ByVal Value As String)
				If (m_ToolTipText <> Value) Then
					m_ToolTipText = Value
					RaiseEvent ToolTipTextChanged()
				End If
			End Set
		End Property

	End Class

	<TypeConverter(GetType(ExpandableObjectConverter))> _
	Public Class CIdentAreaInformation
		''' <summary>
		''' Line events carry 1, 2 or 3, and column events carry 1, telling CIdentArea which labels
		''' to update.
		''' </summary>
		Friend Event ColumnTextAlignChanged(ByVal columnIndex As Integer)
		Friend Event ColumnWidthChanged(ByVal columnIndex As Integer)
		Friend Event LabelChanged(ByVal lineIndex As Integer)
		Friend Event MarginChanged()
		Friend Event TextChanged(ByVal lineIndex As Integer)
		Friend Event ToolTipTextChanged(ByVal lineIndex As Integer)

		Private WithEvents m_Column1 As CIdentAreaColumn
		Private WithEvents m_Line3 As CIdentAreaLine
		Private WithEvents m_Line2 As CIdentAreaLine
		Private WithEvents m_Line1 As CIdentAreaLine

		''' <summary>
		''' Raises MarginChanged on change; CIdentArea may then shrink the margin so three lines of
		''' its font fit.
		''' </summary>
		Private m_Margin As Integer

		<DefaultValue(0)> _
		Public Property Margin() As Integer
			Get
				Return m_Margin
			End Get
			Set(ByVal Value As Integer)
				If (m_Margin <> Value) Then
					m_Margin = Value
					RaiseEvent MarginChanged()
				End If
			End Set
		End Property

		<DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
		Public ReadOnly Property Column1() As CIdentAreaColumn
			Get
				Return m_Column1
			End Get
		End Property

		<DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
		Public ReadOnly Property Line1() As CIdentAreaLine
			Get
				Return m_Line1
			End Get
		End Property

		<DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
		Public ReadOnly Property Line2() As CIdentAreaLine
			Get
				Return m_Line2
			End Get
		End Property

		<DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
		Public ReadOnly Property Line3() As CIdentAreaLine
			Get
				Return m_Line3
			End Get
		End Property


		''' <summary>
		''' Each handler relays a child's event together with that child's number.
		''' </summary>
		Private Sub m_Line1_LabelChanged() Handles m_Line1.LabelChanged
			RaiseEvent LabelChanged(1)
		End Sub

		Private Sub m_Line1_TextChanged() Handles m_Line1.TextChanged
			RaiseEvent TextChanged(1)
		End Sub

		Private Sub m_Line1_ToolTipTextChanged() Handles m_Line1.ToolTipTextChanged
			RaiseEvent ToolTipTextChanged(1)
		End Sub

		Private Sub m_Line2_LabelChanged() Handles m_Line2.LabelChanged
			RaiseEvent LabelChanged(2)
		End Sub

		Private Sub m_Line2_TextChanged() Handles m_Line2.TextChanged
			RaiseEvent TextChanged(2)
		End Sub

		Private Sub m_Line2_ToolTipTextChanged() Handles m_Line2.ToolTipTextChanged
			RaiseEvent ToolTipTextChanged(2)
		End Sub

		Private Sub m_Line3_LabelChanged() Handles m_Line3.LabelChanged
			RaiseEvent LabelChanged(3)
		End Sub

		Private Sub m_Line3_TextChanged() Handles m_Line3.TextChanged
			RaiseEvent TextChanged(3)
		End Sub

		Private Sub m_Line3_ToolTipTextChanged() Handles m_Line3.ToolTipTextChanged
			RaiseEvent ToolTipTextChanged(3)
		End Sub

		Private Sub m_Column1_TextAlignChanged() Handles m_Column1.TextAlignChanged
			RaiseEvent ColumnTextAlignChanged(1)
		End Sub

		Private Sub m_Column1_WidthChanged() Handles m_Column1.WidthChanged
			RaiseEvent ColumnWidthChanged(1)
		End Sub

		''' <summary>
		''' The children are created once here; their properties are read-only, so each WithEvents
		''' hook stays on the same instance.
		''' </summary>
		Public Sub New()
			m_Line1 = New CIdentAreaLine
			m_Line2 = New CIdentAreaLine
			m_Line3 = New CIdentAreaLine

			m_Column1 = New CIdentAreaColumn
		End Sub
	End Class

	''' <summary>
	''' A Component so it can join a designer container; disposing it also disposes the image it
	''' holds at that moment.
	''' </summary>
	<TypeConverter(GetType(ExpandableObjectConverter))> _
	Public Class CIdentAreaImage
		Inherits Component

#Region " Private Data Members "
		Friend Event ImageChanged()
		Friend Event URLChanged()

		Private m_Image As System.Drawing.Image = Nothing
		Private m_URL As String = ""

		Private components As IContainer

#End Region

		''' <summary>
		''' Adding to the container makes the container dispose this object when the container is
		''' disposed.
		''' </summary>
		Public Sub New(ByVal Container As IContainer)
			Me.New()
			Container.Add(Me)
		End Sub

		Public Sub New()
			MyBase.New()

			InitializeComponent()

		End Sub

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If (Not (components Is Nothing)) Then
					components.Dispose()
				End If
				If (Not (m_Image Is Nothing)) Then
					m_Image.Dispose()
				End If
				m_Image = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub

		'NOTE: The following procedure is required by the Component Designer
		'It can be modified using the Component Designer.  Do not modify it
		'using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			components = New System.ComponentModel.Container
		End Sub

		Public Property Image() As System.Drawing.Image
			Get
				Return Me.m_Image
			End Get
			Set(ByVal Value As System.Drawing.Image)
				' Compared by reference: assigning the same instance raises nothing, and a
				' different instance always raises ImageChanged. The replaced image is not
				' disposed here.
				If (Not Me.m_Image Is Value) Then
					m_Image = Value
					RaiseEvent ImageChanged()
				End If
			End Set
		End Property

		<DefaultValue("")> _
		Public Property URL() As String
			Get
				Return Me.m_URL
			End Get
			Set(ByVal Value As String)
				' Uses the same comparison as the line setters, in which Nothing equals an empty
				' string.
				If (Me.m_URL <> Value) Then
					Me.m_URL = Value
					RaiseEvent URLChanged()
				End If
			End Set
		End Property

	End Class

	''' <summary>
	''' Column settings; CIdentArea applies Width and TextAlign to all three line labels.
	''' </summary>
	<TypeConverter(GetType(ExpandableObjectConverter))> _
	Public Class CIdentAreaColumn
		Friend Event WidthChanged()
		Friend Event TextAlignChanged()

		Private m_Width As Integer
		Private m_TextAlign As HorizontalContentAlignment = HorizontalContentAlignment.MiddleLeft

		<DefaultValue(100)> _
		Public Property Width() As Integer
			Get
				Return Me.m_Width
			End Get
			Set(ByVal Value As Integer)
				If (Me.m_Width <> Value) Then
					Me.m_Width = Value
					RaiseEvent WidthChanged()
				End If
			End Set
		End Property

		<DefaultValue(GetType(HorizontalContentAlignment), "MiddleLeft")> _
		Public Property TextAlign() As HorizontalContentAlignment
			Get
				Return Me.m_TextAlign
			End Get
			Set(ByVal Value As HorizontalContentAlignment)
				If (Me.m_TextAlign <> Value) Then
					Me.m_TextAlign = Value
					RaiseEvent TextAlignChanged()
				End If
			End Set
		End Property
	End Class
End Namespace
