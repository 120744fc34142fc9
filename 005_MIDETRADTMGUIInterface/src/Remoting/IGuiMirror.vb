Option Explicit On
Option Strict On


Imports MIDETRA.DTM.Global.Tracing

Namespace Remoting

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The GUI Mirror offers capabilities of the server object how to 
    ''' control the GUI Manager or GUI Controls.
    ''' </summary>
    ''' <remarks>
    ''' This the mirror of the DataServer (the ServerModule itself)
    ''' and implements the functionality which has to do direct with 
    ''' GUI. The DataServer has to forget the Transport Layer (COM ord Remoting)
    ''' otherwise it would be a two-way remoting.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    ''' 
    Public Interface IGUIMirror

#Region "Common Methods"

        ''' <summary>
        ''' Both recording calls take the invoke id of the calling GUI. IGUIControl and IGUIObserver
        ''' expose an id of the same name.
        ''' </summary>
        Sub StopRecording(ByVal astrInvokeId As String)
        Sub RestoreRecorded(ByVal astrInvokeId As String)
        Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode
        Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode

#End Region 'Common Methods

#Region "Navigation"

        ''' <summary>
        ''' UserLevel is the plain integer that every IsVisible, IsEditable and similar check takes.
        ''' UserRole is the same user's role as an enum.
        ''' </summary>
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property UserRole() As UserRoleStates
        ''' <summary>
        ''' Deregistration takes the same four arguments as registration, so pass the group id,
        ''' aspect and observer used when registering.
        ''' </summary>
        Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean

#End Region 'Navigation

#Region "Data Management"

        ''' <summary>
        ''' The childs flag decides whether child groups of the group are read or written along with
        ''' it.
        ''' </summary>
        Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean
        ''' <summary>
        ''' The refresh interval is given in milliseconds, for example 1000 for one refresh per
        ''' second.
        ''' </summary>
        Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Carry out the parameter actions button method execute.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        ''' 
        Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean

        Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean
        Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean

#End Region  'Data Management

#Region "Appearence"

        ''' <summary>
        ''' Language ids are integers here, but IGUIDataControl.SetLanguage takes a string.
        ''' </summary>
        ReadOnly Property LanguageIds() As Integer()
        ReadOnly Property CurrentLanguageId() As Integer
        ''' <summary>
        ''' CurrentLanguageId is read-only, so the language can only be changed through this method.
        ''' </summary>
        Sub SetCurrentLanguageId(ByVal anId As Integer)

#End Region  'Appearence

#Region "Interactions"

        ''' <summary>
        ''' The value is always passed as a string, whatever the parameter's style.
        ''' </summary>
        Function EditParameter(ByVal astrInvokeId As String, ByVal aParameter As IGUIParameter, ByVal aValue As String) As Boolean
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean
        Function GetParameter(ByVal astrName As String) As IGUIParameter
        Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean

#End Region 'Interactions

    End Interface 'IGUIMirror 
End Namespace
