' Adapts one process value to the function-argument interface, exposing it as text, integer or
' double. Every other member answers empty, zero or a default, and setters have no effect.
' CSeparatorArgument builds on it for a separator: identity and label come from the separator, and
' tokens are looked up among its values. Separator flags set on that argument are held as a
' pending change until Detach writes them back and reports an argument-state event.
Option Strict On
Option Explicit On

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

Public Class CValueArgument
	Implements IFunctionArgumentEx

	''' <summary>
	''' Stored by Attach; protected so derived classes can read it.
	''' </summary>
	Protected m_nUserLevel As Integer = 0
	Protected m_Value As CProcessValue = Nothing
	Protected Sub New()
		MyBase.new()
	End Sub
	Public Sub New(ByVal aValue As CProcessValue)
		MyBase.new()

		m_Value = aValue
	End Sub


	Public Overridable Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionNotify.Attach
		m_nUserLevel = anUserLevel
	End Sub

	''' <summary>
	''' Returns the default ftEvent value; CSeparatorArgument ORs its own event with this result.
	''' </summary>
	Public Overridable Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent Implements IFunctionNotify.Detach
	End Function


	Public Overridable ReadOnly Property Comment() As String Implements IFunctionArgument.Comment
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable ReadOnly Property CommunicationItem() As String Implements IFunctionArgument.CommunicationItem
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable ReadOnly Property DataSource() As MIDETRA.DTM.PrivateFunctions.TDataSource Implements IFunctionArgument.DataSource
		Get
		End Get
	End Property

	Public Overridable ReadOnly Property DefaultValue() As String Implements IFunctionArgument.DefaultValue
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable Property DirectoryFlags() As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags Implements IFunctionArgument.DirectoryFlags
		Get
		End Get
		Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags)
		End Set
	End Property

	''' <summary>
	''' Without a value the result is 0.0; otherwise it is whatever dblValue holds after
	''' GetConvertValue, starting from 0.0. Assignments are ignored.
	''' </summary>
	Public Overridable Property DoubleValue() As Double Implements IFunctionArgument.DoubleValue
		Get
			If m_Value Is Nothing Then
				Return (0.0)
			End If
			Dim dblValue As Double = 0.0
			m_Value.GetConvertValue(dblValue)

			Return (dblValue)
		End Get
		Set(ByVal Value As Double)
		End Set
	End Property

	Public Overridable Property ErrorMessage() As String Implements IFunctionArgument.ErrorMessage
		Get
			Return (String.Empty)
		End Get
		Set(ByVal Value As String)
		End Set
	End Property

	Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgument.GetObjectFromToken
		Return (Nothing)
	End Function

	Public Overridable ReadOnly Property ID() As String Implements IFunctionArgument.ID
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable Property IconIndex() As Integer Implements IFunctionArgument.IconIndex
		Get
		End Get
		Set(ByVal Value As Integer)
		End Set
	End Property

	''' <summary>
	''' Same pattern as DoubleValue, with 0 as the starting and fallback value.
	''' </summary>
	Public Overridable Property IntValue() As Integer Implements IFunctionArgument.IntValue
		Get
			If m_Value Is Nothing Then
				Return (0)
			End If

			Dim nIntValue As Integer = 0
			m_Value.GetConvertValue(nIntValue)

			Return (nIntValue)
		End Get
		Set(ByVal Value As Integer)
		End Set
	End Property

	Public Overridable ReadOnly Property Name() As String Implements IFunctionArgument.Name
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable Property ParameterFlags() As MIDETRA.DTM.PrivateFunctions.TParameterFlags Implements IFunctionArgument.ParameterFlags
		Get
		End Get
		Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TParameterFlags)
		End Set
	End Property

	Public Overridable ReadOnly Property Range() As String Implements IFunctionArgument.Range
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable Property SeparatorFlags() As MIDETRA.DTM.PrivateFunctions.TSeparatorFlags Implements IFunctionArgument.SeparatorFlags
		Get
		End Get
		Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TSeparatorFlags)
		End Set
	End Property

	Public Overridable ReadOnly Property ShortName() As String Implements IFunctionArgument.ShortName
		Get
			Return (String.Empty)
		End Get
	End Property

	Public Overridable Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
		Get
		End Get
		Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
		End Set
	End Property

	Public Overridable ReadOnly Property Unit() As String Implements IFunctionArgument.Unit
		Get
			Return (String.Empty)
		End Get
	End Property

	''' <summary>
	''' The process value's own text; Nothing gives an empty string, and assigned text is discarded.
	''' </summary>
	Public Overridable Property Value() As String Implements IFunctionArgument.Value
		Get
			If m_Value Is Nothing Then
				Return (String.Empty)
			End If

			Return (m_Value.ToString)
		End Get
		Set(ByVal Value As String)
		End Set
	End Property
End Class

''' <summary>
''' Separator-backed argument: queries go to the separator, except flags, which can be changed
''' locally and are committed by Detach.
''' </summary>
Public Class CSeparatorArgument
	Inherits CValueArgument

	Protected m_Separator As CSeparator = Nothing
	Public Sub New(ByVal aSeparator As CSeparator)
		MyBase.new()

		m_Separator = aSeparator
	End Sub
	''' <summary>
	''' Writes pending flags to the separator and adds ftArgState only when a change is pending;
	''' otherwise just the base result is returned.
	''' </summary>
	Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
		Dim fetState As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
		If m_SeparatorFlags.IsNull = False Then
			' m_SeparatorFlags is reset after the write, so a later Detach writes and
			' reports only new changes.
			m_Separator.ArgProperties = m_SeparatorFlags
			m_SeparatorFlags = New CArgProperties

			fetState = IFunctionNotify.ftEvent.ftArgState
		End If

		Return (fetState Or MyBase.Detach(astrClient))
	End Function
	Public Overrides ReadOnly Property ID() As String
		Get
			Return (m_Separator.Name)
		End Get
	End Property

	Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
		' Tokens are looked up among the separator's values under the _SEPARATOR type key; the
		' shared Empty instance, compared by reference, means no match and yields Nothing.
		Dim separatorValue As CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, "_SEPARATOR")
		If separatorValue Is CProcessValue.Empty Then
			Return (Nothing)
		End If

		Return (separatorValue.ToString)
	End Function
	Public Overrides ReadOnly Property Name() As String
		Get
			Return (m_Separator.Label)
		End Get
	End Property

	''' <summary>
	''' Pending flag change; a null CArgProperties means nothing is pending and the separator's own
	''' flags apply.
	''' </summary>
	Private m_SeparatorFlags As New CArgProperties
	Public Overrides Property SeparatorFlags() As TSeparatorFlags
		Get
			' A pending value shadows the separator's flags until Detach commits it.
			If m_SeparatorFlags.IsNull = False Then
				Return (m_SeparatorFlags.SeparatorFlags)
			End If

			Dim props As CArgProperties = m_Separator.ArgProperties()
			Return (props.SeparatorFlags)
		End Get
		Set(ByVal Value As TSeparatorFlags)
			Dim props As CArgProperties = m_Separator.ArgProperties()
			' A value is stored only when it differs from the separator's flags. Setting the
			' separator's own value again drops an earlier pending value.
			If props.SeparatorFlags <> Value Then
				m_SeparatorFlags = New CArgProperties(Value)
			Else
				m_SeparatorFlags = New CArgProperties
			End If
		End Set
	End Property

End Class
