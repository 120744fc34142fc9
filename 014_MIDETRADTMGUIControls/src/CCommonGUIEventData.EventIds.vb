Option Strict On

''' <summary>
''' The event ids that the event data classes of the areas name (CIdentEventData.eEventId,
''' CToolBarEventData.eEventId, CApplAreaEventData.eEventId, CLoginAreaEventData.eEventId,
''' CGPIEventData.eEventId). The identification area dispatches them in one Select Case, so they
''' are one enum, valued like the other GUI event ids (see GUIEventIds.vb).
''' </summary>
Partial Public Class CCommonGUIEventData

    Public Enum eEventId
        ReloadData = ChangeEvents.IdentificationUpdate
        IdentText = ChangeEvents.IdentificationSetLanguage
        IdentVisible = ChangeEvents.IdentificationVisibleChanged
        StateChanged = ChangeEvents.ToolButtonClicked
        SelectGroup = ChangeEvents.NavigationSetTreeViewStructure
        SendingSpecificAreaDecoration = ChangeEvents.ApplicationUpdate
        UpdateParameters = ChangeEvents.ApplicationUpdateParameterStates
        UpdateData = ChangeEvents.DataModelUpdate
        ShowBeforeSelectGroup = GUIEventIdValues.ShowBeforeSelectGroup
        LoginPass = GUIEventIdValues.LoginPass
        Logout = GUIEventIdValues.Logout
        GPICommTimeout = GUIEventIdValues.GPICommTimeout
    End Enum

End Class
