' Holds the panels of a status bar in list order, keeps each panel's Index equal to its list
' position, and re-raises panel notifications as its own Friend events. Only one panel is wired at
' a time: the WithEvents field follows the panel most recently added or read through the indexer,
' so notifications come from that panel alone.
Option Explicit On
Option Strict On


Namespace StatusBar

    ''' <summary>
    ''' Collection of <see cref="CPanel">Panels</see> of a Statusbar.
    ''' </summary>
    Public Class CPanelCollection
        Inherits CollectionBase

#Region " Events "

        Friend Event StateChanged(ByVal panel As CPanel)
        Friend Event PanelPropertyChanged(ByVal panel As CPanel, ByVal propertyChanged As CPanel.PanelChangedEvents)

#End Region ' Events

#Region " Private members "

        ''' <summary>
        ''' Whichever panel is stored here is the one whose events are handled; adding a panel or
        ''' reading one through the indexer moves the subscription to it.
        ''' </summary>
        Private WithEvents m_curItem As CPanel

#End Region ' Private members

#Region " Indexer "

        Default Public Property Item(ByVal aIndex As Integer) As CPanel
            Get
                ' An out-of-range read returns Nothing instead of throwing and leaves the
                ' subscription where it was.
                If aIndex >= 0 And aIndex < List.Count Then
                    m_curItem = CType(List.Item(aIndex), CPanel)
                    Return m_curItem
                End If
                Return Nothing
            End Get
            Set(ByVal Value As CPanel)
                List.Item(aIndex) = Value
                Value.Index = aIndex
            End Set
        End Property

#End Region ' Indexer

#Region " Public methods "

        Friend Shadows Function Add(ByVal aPanel As CPanel) As Integer
            ' Index is set here from the list position; the setter and Remove keep it in step.
            aPanel.Index = List.Add(aPanel)
            m_curItem = aPanel
            Return aPanel.Index
        End Function

        Friend Shadows Sub Remove(ByVal aValue As CPanel)
            ' The panel's states are cleared before it leaves the list; afterwards every remaining
            ' panel is renumbered, so removing index 1 from three panels moves the former index 2
            ' down to 1.
            aValue.ConfiguredStates.Clear()
            List.Remove(aValue)
            For i As Integer = 0 To List.Count - 1
                CType(List.Item(i), CPanel).Index = i
            Next
        End Sub

#End Region ' Public methods

#Region " Private methods "

        Private Sub m_curItem_PanelPropertyChanged(ByVal propertyChanged As CPanel.PanelChangedEvents) Handles m_curItem.PanelPropertyChanged
            ' Subscribers may read the indexer while handling the event, which moves the
            ' WithEvents field to another panel; saving it first and restoring it afterwards keeps
            ' listening to the panel that raised the notification.
            Dim myCurItem As CPanel = m_curItem
            RaiseEvent PanelPropertyChanged(m_curItem, propertyChanged)
            If myCurItem IsNot m_curItem Then
                m_curItem = myCurItem
            End If
        End Sub

        Private Sub m_curItem_StateChanged() Handles m_curItem.StateChanged
            ' Same save-and-restore as the property handler, so a subscriber reading other panels
            ' does not drop this panel's subscription.
            Dim myCurItem As CPanel = m_curItem
            RaiseEvent StateChanged(m_curItem)
            If myCurItem IsNot m_curItem Then
                m_curItem = myCurItem
            End If
        End Sub

#End Region ' Private methods

    End Class

End Namespace
