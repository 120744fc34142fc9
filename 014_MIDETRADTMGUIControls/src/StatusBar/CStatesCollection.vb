' Holds the per-state configurations of one panel and reports changes to a state's text, tooltip
' or icon, tagged with that state's list position. Only the state last added or read through the
' indexer is wired to the WithEvents field, so a caller that reads a state by index and then sets
' its properties gets those changes forwarded. Clone builds a separate collection of cloned
' states.
Option Explicit On
Option Strict On

Imports System.ComponentModel

Namespace StatusBar

    ''' <summary>
    ''' Collection of <see cref="CState">states</see> for the statusbar.
    ''' </summary>
    ''' <remarks>This collection maintains <see cref="CState">states</see>.</remarks>
    <EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public Class CStatesCollection
        Inherits CollectionBase
        Implements ICloneable

#Region " Events "

        Friend Event StatePropertyChanged(ByVal stateIndex As Integer, ByVal stateChanged As CState.StateChangedEvents)

#End Region ' Events

#Region " Private members "

        Private WithEvents m_curItem As CState

#End Region ' Private members

#Region " Public methods "

        Friend Overloads Function Add(ByVal aState As CState) As Integer
            Dim res As Integer = List.Add(aState)
            m_curItem = aState
            Return res
        End Function

        Friend Overloads Sub Remove(ByVal aValue As CState)
            List.Remove(aValue)
        End Sub

#End Region ' Public methods

#Region " Public properties "

        Default Public Property Item(ByVal aIndex As Integer) As CState
            Get
                ' Reading a state moves the subscription to it; an index outside the list throws
                ' from the underlying list rather than returning Nothing.
                m_curItem = CType(List.Item(aIndex), CState)
                Return m_curItem
            End Get

            Set(ByVal Value As CState)
                List.Item(aIndex) = Value
            End Set
        End Property

#End Region ' Public properties

#Region " Private methods "

        Private Sub m_curItem_StatePropertyChanged(ByVal aStateChanged As CState.StateChangedEvents) Handles m_curItem.StatePropertyChanged
            ' The position is looked up when the event fires; a state that is no longer in the
            ' list reports -1.
            RaiseEvent StatePropertyChanged(List.IndexOf(m_curItem), aStateChanged)
        End Sub

#End Region ' Private methods

#Region " ICloneable Members "

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim myClone As New CStatesCollection
            For Each myState As CState In List
                Dim myStateClone As CState = CType(myState.Clone, CState)
                ' Add moves the clone's subscription, so the new collection ends up listening to
                ' its last state.
                myClone.Add(myStateClone)
            Next
            Return myClone
        End Function

#End Region ' ICloneable Members

    End Class

End Namespace
