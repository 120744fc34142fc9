' Carries identification data through the mediator: three line texts and labels, device and
' company image paths and link paths, a visibility flag and the data server. The two-argument
' constructor copies the texts, paths and links from the server's IdentificationData once, so
' later changes on the server are not seen. The label fields are not filled there and stay Nothing
' until set. CIdentArea reads the texts, paths, links and server on identification events and sets
' Visible for IdentVisible events.
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace IdentificationArea
	Public Class CIdentEventData
		Inherits CCommonGUIEventData
		Implements IGUIIdentification

#Region " Private Data Members "

		Private m_Visible As Boolean
		Private m_Line1Label As String
		Private m_Line1Text As String
		Private m_Line2Label As String
		Private m_Line2Text As String
		Private m_Line3Label As String
		Private m_Line3Text As String
		Private m_DeviceImagePath As String
		Private m_CompanyImagePath As String
		Private m_DeviceImageUrlPath As String
		Private m_CompanyImageUrlPath As String
		''' <summary>
		''' Passed on so CIdentArea can take it as its data server on the first identification
		''' event.
		''' </summary>
		Private m_GUIDataServer As IGUIDataServer

#End Region

		''' <summary>
		''' Leaves every field empty; used where only the event id, and possibly Visible, matter, as
		''' in the IdentVisible report.
		''' </summary>
		Sub New(ByVal aEventId As Integer)
			MyBase.New(aEventId)
		End Sub

		''' <summary>
		''' aIGUIDataServer must not be Nothing, since its IdentificationData is read at once.
		''' </summary>
		Sub New(ByVal aEventId As Integer, ByVal aIGUIDataServer As IGUIDataServer)
			MyBase.New(aEventId)
			Dim vIGUIIdentificationData As IGUIIdentificationData

			vIGUIIdentificationData = aIGUIDataServer.IdentificationData
			m_GUIDataServer = aIGUIDataServer

			m_Line1Text = vIGUIIdentificationData.Line1Text

			m_Line2Text = vIGUIIdentificationData.Line2Text

			m_Line3Text = vIGUIIdentificationData.Line3Text

			m_DeviceImagePath = vIGUIIdentificationData.DeviceImagePath
			m_CompanyImagePath = vIGUIIdentificationData.CompanyImagePath
			m_CompanyImageUrlPath = vIGUIIdentificationData.CompanyImageUrlPath
			m_DeviceImageUrlPath = vIGUIIdentificationData.DeviceImageUrlPath
		End Sub

#Region " properties "

		''' <summary>
		''' Filled by CIdentArea when it reports its visibility with an IdentVisible event.
		''' </summary>
		Public Property Visible() As Boolean
			Get
				Return Me.m_Visible
			End Get
			Set(ByVal Value As Boolean)
				Me.m_Visible = Value
			End Set
		End Property

		Public Property GUIDataServer() As IGUIDataServer
			Get
				Return Me.m_GUIDataServer
			End Get
			Set(ByVal Value As IGUIDataServer)
				Me.m_GUIDataServer = Value
			End Set
		End Property

#End Region

#Region "CompanyImagePath"

		Public Property CompanyImagePath() As String Implements IGUIIdentification.CompanyImagePath
			Get
				Return Me.m_CompanyImagePath
			End Get
			Set(ByVal Value As String)
				' Compared by reference, while the line setters compare by value; in both cases
				' the stored value ends up equal to Value, and the same holds for the other path
				' setters.
				If Not Me.m_CompanyImagePath Is Value Then
					Me.m_CompanyImagePath = Value
				End If
			End Set
		End Property

		Public Property DeviceImagePath() As String Implements IGUIIdentification.DeviceImagePath
			Get
				Return Me.m_DeviceImagePath
			End Get
			Set(ByVal Value As String)
				If Not Me.m_DeviceImagePath Is Value Then
					Me.m_DeviceImagePath = Value
				End If
			End Set
		End Property

		Public Property Line1Label() As String Implements IGUIIdentification.Line1Label
			Get
				Return Me.m_Line1Label
			End Get
			Set(ByVal Value As String)
				' VB treats Nothing and "" as equal here, so assigning one over the other keeps
				' the old value; the other line setters behave the same way.
				If (Me.m_Line1Label <> Value) Then
					Me.m_Line1Label = Value
				End If
			End Set
		End Property
		Public Property Line1Text() As String Implements IGUIIdentification.Line1Text
			Get
				Return Me.m_Line1Text
			End Get
			Set(ByVal Value As String)
				If (Me.m_Line1Text <> Value) Then
					Me.m_Line1Text = Value
				End If
			End Set
		End Property
		Public Property Line2Label() As String Implements IGUIIdentification.Line2Label
			Get
				Return Me.m_Line2Label
			End Get
			Set(ByVal Value As String)
				If (Me.m_Line2Label <> Value) Then
					Me.m_Line2Label = Value
				End If
			End Set
		End Property
		Public Property Line2Text() As String Implements IGUIIdentification.Line2Text
			Get
				Return Me.m_Line2Text
			End Get
			Set(ByVal Value As String)
				If (Me.m_Line2Text <> Value) Then
					Me.m_Line2Text = Value
				End If
			End Set
		End Property

		Public Property Line3Label() As String Implements IGUIIdentification.Line3Label
			Get
				Return Me.m_Line3Label
			End Get
			Set(ByVal Value As String)
				If (Me.m_Line3Label <> Value) Then
					Me.m_Line3Label = Value
				End If
			End Set
		End Property

		Public Property Line3Text() As String Implements IGUIIdentification.Line3Text
			Get
				Return Me.m_Line3Text
			End Get
			Set(ByVal Value As String)
				If (Me.m_Line3Text <> Value) Then
					Me.m_Line3Text = Value
				End If
			End Set
		End Property

		Public Property CompanyImageUrlPath() As String Implements IGUIIdentification.CompanyImageUrlPath
			Get
				Return m_CompanyImageUrlPath
			End Get
			Set(ByVal Value As String)
				If Not Me.m_CompanyImageUrlPath Is Value Then
					Me.m_CompanyImageUrlPath = Value
				End If
			End Set
		End Property

		Public Property DeviceImageUrlPath() As String Implements IGUIIdentification.DeviceImageUrlPath
			Get
				Return Me.m_DeviceImageUrlPath
			End Get
			Set(ByVal Value As String)
				If Not Me.m_DeviceImageUrlPath Is Value Then
					Me.m_DeviceImageUrlPath = Value
				End If
			End Set
		End Property

#End Region

	End Class
End Namespace
