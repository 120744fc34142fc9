Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting

    ''' <summary>
    ''' Keeps the GUIs (IGUIObserver) that are open on the DTM and passes each GUI event to all of
    ''' them. It also counts the communications running for the GUIs: each start increments the
    ''' counter, a reset sets it back to 0.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDtmGUIObserver

        Private m_RegisteredGuis As New ArrayList
        Private m_nCommInProgress As Integer = 0
        Private ReadOnly m_SyncObject As New Object

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds a GUI; a GUI that is registered already is refused (False).
        ''' </summary>
        Public Function Register(ByVal aGuiObserver As IGUIObserver) As Boolean
            If aGuiObserver Is Nothing Then Return False
            SyncLock m_SyncObject
                If m_RegisteredGuis.Contains(aGuiObserver) Then Return False
                m_RegisteredGuis.Add(aGuiObserver)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Removes a GUI; False when it was not registered.
        ''' </summary>
        Public Function Deregister(ByVal aGuiObserver As IGUIObserver) As Boolean
            SyncLock m_SyncObject
                If Not m_RegisteredGuis.Contains(aGuiObserver) Then Return False
                m_RegisteredGuis.Remove(aGuiObserver)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Passes the event to every registered GUI, in registration order. True when every GUI
        ''' accepted it; a GUI that throws counts as refusing, and the others still get the event.
        ''' </summary>
        Public Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
            Dim Guis() As Object
            SyncLock m_SyncObject
                Guis = m_RegisteredGuis.ToArray()
            End SyncLock
            Dim bResult As Boolean = True
            For Each Gui As IGUIObserver In Guis
                Try
                    If Not Gui.GUIEvent(aEvent, aEventParameter) Then bResult = False
                Catch ex As Exception
                    bResult = False
                End Try
            Next
            Return bResult
        End Function

        Public ReadOnly Property RegisteredGuiCount() As Integer
            Get
                SyncLock m_SyncObject
                    Return m_RegisteredGuis.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The registered GUIs, in registration order.
        ''' </summary>
        Public ReadOnly Property RegisteredGuis() As IGUIObserver()
            Get
                SyncLock m_SyncObject
                    Return CType(m_RegisteredGuis.ToArray(GetType(IGUIObserver)), IGUIObserver())
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' CommInProgressIncrement counts a started communication, CommInProgressReset clears the
        ''' count. Returns True while a communication is counted.
        ''' </summary>
        Public Function SetCommunicationInProgressCounter(ByVal aState As CommunicationInProgressStates) As Boolean
            SyncLock m_SyncObject
                If aState = CommunicationInProgressStates.CommInProgressIncrement Then
                    m_nCommInProgress += 1
                Else
                    m_nCommInProgress = 0
                End If
                Return m_nCommInProgress > 0
            End SyncLock
        End Function

    End Class

End Namespace
