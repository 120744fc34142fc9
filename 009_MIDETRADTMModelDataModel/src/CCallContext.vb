''' <summary>
''' The action in which the data model calls a function of the device database (PreRead,
''' PostEdit, an external control ...). The global action is the one a finished server order was
''' started with; a function called without its own action runs in that one.
''' </summary>
Public Class CCallContext

    Public Enum eAction
        aaUnkown = 0
        aaReadDevice = 1
        aaWriteDevice = 2
        aaSetLanguage = 3
        aaGUISetParam = 4
        aaGetExtControl = 5
        aaExCtrlUpdateDataFrom = 6
        acReadFromOnline = 7
        acWriteToOnline = 8
        acTotalWrite = 9
    End Enum

    Private m_GlobalAction As eAction = eAction.aaUnkown

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called when an order completes, before its callback runs.
    ''' </summary>
    Public Sub EnterGlobalAction(ByVal aAction As eAction)
        m_GlobalAction = aAction
    End Sub

    Public ReadOnly Property GlobalAction() As eAction
        Get
            Return m_GlobalAction
        End Get
    End Property

    ''' <summary>
    ''' An explicit action wins; aaUnkown falls back to the global action.
    ''' </summary>
    Public Function GetAction(ByVal aAction As eAction) As eAction
        If aAction <> eAction.aaUnkown Then Return aAction
        Return m_GlobalAction
    End Function
End Class
