Option Explicit On
Option Strict On

Namespace StatusBar

    ''' <summary>
    ''' Event data that carries status bar panels: all panels of a status bar (configure, update
    ''' language) or the one panel whose state changed.
    ''' </summary>
    Public Class CStatusBarEventData
        Inherits CCommonGUIEventData
        Implements [Interface].IGUIStatusBar

#Region " Private members "

        Private m_Panels As CPanelCollection
        Private m_Panel As CPanel

#End Region ' Private members

#Region " Instance constructors "

        Public Sub New(ByVal aEventId As Integer, ByVal aPanels As CPanelCollection)
            MyBase.New(aEventId)
            m_Panels = aPanels
        End Sub

        Public Sub New(ByVal aEventId As Integer, ByVal aPanel As CPanel)
            MyBase.New(aEventId)
            m_Panel = aPanel
        End Sub

#End Region ' Instance constructors

#Region " IGUIStatusBar "

        ''' <summary>
        ''' The panel of the given StatusBarPanels id, Nothing if the data carries no such panel.
        ''' </summary>
        Public ReadOnly Property Panel(ByVal aIndex As Integer) As Object Implements [Interface].IGUIStatusBar.Panel
            Get
                If Not m_Panels Is Nothing Then
                    Return m_Panels(aIndex)
                End If
                If Not m_Panel Is Nothing AndAlso CInt(m_Panel.PanelType) = aIndex Then
                    Return m_Panel
                End If
                Return Nothing
            End Get
        End Property

#End Region ' IGUIStatusBar

    End Class

End Namespace
