Public Class CGUIEventServerData
    Inherits CCommonGUIEventData

    ''' <summary>
    ''' This stays Nothing when the event-id-only constructor is used, so GUIDataServer may return
    ''' Nothing.
    ''' </summary>
    Private m_GUIDataServer As [Interface].Remoting.IGUIDataServer = Nothing
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIEventServerData"/> class.
    ''' </summary>
    ''' <param name="aEventId">The event id.</param>
    Public Sub New(ByVal aEventId As Integer)
        MyBase.New(aEventId)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIEventServerData"/> class.
    ''' </summary>
    ''' <param name="aEventId">The event id.</param>
    ''' <param name="aGUIDataServer">The GUI data server.</param>
    Public Sub New(ByVal aEventId As Integer, ByVal aGUIDataServer As [Interface].Remoting.IGUIDataServer)
        MyBase.New(aEventId)
        ' The reference is stored as passed, so Nothing gives the same result as the one-argument
        ' constructor.
        m_GUIDataServer = aGUIDataServer
    End Sub

    ''' <summary>
    ''' IDeviceDataDisplay
    ''' </summary>
    ''' <returns>GUIDataServer IDeviceDataDisplay</returns>
    Public ReadOnly Property GUIDataServer() As [Interface].Remoting.IGUIDataServer
        Get
            Return m_GUIDataServer
        End Get
    End Property

End Class
