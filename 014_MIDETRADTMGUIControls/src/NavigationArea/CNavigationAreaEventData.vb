Imports Iksdtmpf.PrivateFunctions
Imports MIDETRA.DTM.GUI.PrivateFunctions

Namespace NavigationArea

    ''' <summary>
    ''' Event data describing the current navigation selection. Each property only stores its value
    ''' for the receiver of the event.
    ''' </summary>
    Public Class CNavigationAreaEventData

        Inherits CGUIEventServerData

        ''' <summary>
        ''' Carries a navigation selection from the sender to the receiver of an event. A
        ''' constructor hands the event id, and optionally a data server, to CGUIEventServerData.
        ''' The sender then fills Hidden, the selected index and key, and the node through their
        ''' setters. OnlineMode has no setter, so its value must be chosen when the object is
        ''' created.
        ''' </summary>
        Private m_Hidden As Boolean
        ''' <summary>
        ''' Defaults to 0, and SelectedNodeKey defaults to Nothing, until the sender assigns them.
        ''' </summary>
        Private m_SelectedNodeIndex As Integer
        Private m_SelectedNodeKey As String
        Private m_NavigationNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode
        ''' <summary>
        ''' Exposed only through the read-only OnlineMode, so it cannot change after construction.
        ''' </summary>
        Private m_bOnlineMode As Boolean 'VR 3548

        Public Sub New(ByVal aEventId As Integer)
            MyBase.New(aEventId)
        End Sub

        ''' <summary>
        ''' Forwards both arguments to the base constructor and keeps nothing of its own.
        ''' </summary>
        Public Sub New(ByVal aEventId As Integer, ByVal aGUIDataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer)
            MyBase.New(aEventId, aGUIDataServer)
        End Sub

        ''' <summary>
        ''' Only this constructor sets OnlineMode; the other two leave it False.
        ''' </summary>
        Public Sub New(ByVal aEventId As Integer, ByVal aGUIDataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer, ByVal abOnlineMode As Boolean) 'VR 3548
            MyBase.New(aEventId, aGUIDataServer)
            Me.m_bOnlineMode = abOnlineMode 'VR 3548
        End Sub


        Public Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
            Set(ByVal Value As Boolean)
                m_Hidden = Value
            End Set
        End Property

        Public Property SelectedNodeIndex() As Integer
            Get
                Return m_SelectedNodeIndex
            End Get
            Set(ByVal Value As Integer)
                ' The check only skips assigning an equal value, so setting 3 over a stored 3
                ' still leaves 3.
                If m_SelectedNodeIndex <> Value Then
                    m_SelectedNodeIndex = Value
                End If
            End Set
        End Property

        Public Property SelectedNodeKey() As String
            Get
                Return m_SelectedNodeKey
            End Get
            Set(ByVal Value As String)
                ' VB string inequality treats Nothing and "" as equal, so assigning "" while the
                ' key is still Nothing leaves it Nothing.
                If m_SelectedNodeKey <> Value Then
                    m_SelectedNodeKey = Value
                End If
            End Set
        End Property

        Public Property NavigationNode() As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode
            Get
                Return m_NavigationNode
            End Get
            Set(ByVal value As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode)
                ' Stores the reference as given, so Nothing is accepted and later returned by the
                ' getter.
                m_NavigationNode = value
            End Set
        End Property

        'VR 3548
        Public ReadOnly Property OnlineMode() As Boolean
            Get
                Return m_bOnlineMode
            End Get
        End Property
    End Class

End Namespace
