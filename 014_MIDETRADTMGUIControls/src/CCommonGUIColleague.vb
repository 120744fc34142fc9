Option Strict On
Option Explicit On 
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Controls.ApplicationArea
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versioning

''' <summary>
''' CCommonGUIColleague is the base class for all GUI Views
''' </summary>
Public Class CCommonGUIColleague
    Inherits CGUIColleague
    Implements IGUIObserver

#Region "Events"

    ''' <summary>
    ''' Event to inform about a change of the ShowToolTips flag
    ''' </summary>
    Public Event ShowToolTipsChanged As System.EventHandler


#End Region

#Region "Attributes"

    ''' <summary>
    ''' Required by the Control Designer
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' flag used to show Tooltips
    ''' </summary>
    Private m_ShowToolTips As Boolean = True

    ''' <summary>
    ''' unique id for observer registration
    ''' (not seen by outside, until intern needed)
    ''' </summary>
    ''' <remarks>
    ''' attribute is used to forward Server value changes to the client
    ''' </remarks>
    Private m_TriggerUpdateID As String = System.Guid.NewGuid.ToString()

#End Region


#Region "Properties"

#End Region


#Region "Subroutines and Functions"

    ''' <summary>
    ''' Standard constructor
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The constructor is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    Public Sub New()
        ' InitializeComponent creates the components container that Dispose releases.
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' dispose watches for internal GUI client framework components
    ''' and external control components
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="disposing">A Boolean to test for disposing</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on explicit disposal, not on the finalizer path. The base
        ' Dispose runs in both cases.
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' send Trace to the events listener 
    ''' at mediator without internal tracing
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aMessage">The name of the message</param>
    ''' <param name="aMethod">The method of the message</param>
    ''' <param name="aSeverity">The severity of the message</param>
    Protected Sub GUITrace(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, _
                   Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Info)
        ' This takes the same path as Trace: the message goes out only as a mediator event and
        ' nothing is written locally.
        Me.ChangedGUI(New CGUIControlEventData(aMessage, aMethod, aSeverity), Me)
    End Sub

    ''' <summary>
    ''' Test, if view permission is allowed
    ''' (The node is visible or displayed by the screen)
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aNode">The selected Treenode</param>
    ''' <param name="aNodeOption">The option of the node</param>
    ''' <param name="aLocked">A Boolean to test for locking</param>
    ''' <param name="aDisabled">A Boolean to test for disabling</param>
    ''' <param name="aCommunicationIsSet">A Boolean to test for the communication status</param>
    ''' <param name="aUserLevel">The current User Level</param>
    ''' <returns>
    ''' True, if the node is readable
    ''' </returns>
    Protected Shared Function IsNodeReadable(ByVal aNode As IGUINavigationNode, _
                               ByVal aNodeOption As NodeChildOption, _
                               ByVal aLocked As Boolean, _
                               ByVal aDisabled As Boolean, _
                               ByVal aCommunicationIsSet As Boolean, _
                               ByVal aUserLevel As Integer) As Boolean
        Dim bResult As Boolean
        ' The node is tested for Nothing here, before it is dereferenced below. And evaluates
        ' every operand, which is harmless because all of them are plain Boolean values. A lock, a
        ' disable or missing communication denies reading without asking the node.
        bResult = Not aLocked And Not aDisabled And aCommunicationIsSet And Not aNode Is Nothing
        If Not bResult Then
            Return False
        End If
        ' Once all preconditions are met, the node decides from the user level and the child
        ' option.
        Return aNode.IsReadable(aUserLevel, aNodeOption)
    End Function

    ''' <summary>
    ''' Test, if edit permission is allowed
    ''' (The node is visible or displayed by the screen)
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aNode">The selected Treenode</param>
    ''' <param name="aNodeOption">The option of the node</param>
    ''' <param name="aLocked">A Boolean to test for locking</param>
    ''' <param name="aDisabled">A Boolean to test for disabling</param>
    ''' <param name="aCommunicationIsSet">A Boolean to test for the communication status</param>
    ''' <param name="aUserLevel">The current User Level</param>
    ''' <returns>
    ''' True, if the node is writeable
    ''' </returns>
    Protected Shared Function IsNodeWriteable(ByVal aNode As IGUINavigationNode, _
                               ByVal aNodeOption As NodeChildOption, _
                               ByVal aLocked As Boolean, _
                               ByVal aDisabled As Boolean, _
                               ByVal aCommunicationIsSet As Boolean, _
                               ByVal aUserLevel As Integer) As Boolean
        Dim bResult As Boolean
        ' This is the same gate as IsNodeReadable: the node is asked only when not locked, not
        ' disabled, communicating and not Nothing.
        bResult = Not aLocked And Not aDisabled And aCommunicationIsSet And Not aNode Is Nothing
        If Not bResult Then
            Return False
        End If
        Return aNode.IsWriteable(aUserLevel, aNodeOption)
    End Function

    ''' <summary>
    ''' Test, if print permission is allowed
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aNode">The selected Treenode</param>
    ''' <param name="aNodeOption">The option of the node</param>
    ''' <param name="aLocked">A Boolean to test for locking</param>
    ''' <param name="aDisabled">A Boolean to test for disabling</param>
    ''' <param name="aUserLevel">The current User Level</param>
    ''' <returns>
    ''' True, if the node is printable
    ''' </returns>
    Protected Shared Function IsNodePrintable(ByVal aNode As IGUINavigationNode, _
                                    ByVal aNodeOption As NodeChildOption, _
                                    ByVal aLocked As Boolean, _
                                    ByVal aDisabled As Boolean, _
                                    ByVal aUserLevel As Integer) As Boolean
        Dim bResult As Boolean
        ' Unlike read and write, printing does not require communication, so it can be allowed
        ' offline.
        bResult = Not aLocked And Not aDisabled And Not aNode Is Nothing
        If Not bResult Then
            Return False
        End If
        Return aNode.IsPrintable(aUserLevel, aNodeOption)
    End Function

    ''' <summary>
    ''' Calls the guiManager to read or write something out of or into a PA
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aCommReq">The type of communication request</param>
    ''' <param name="aSelectedNode">The node</param>
    ''' <returns>
    '''  True, if the communication request was handled
    ''' </returns>
    Protected Function SendCommunicationRequest(ByVal aCommReq As GuiCommunicationRequest, _
                            ByVal aSelectedNode As IGUINavigationNode) As Boolean
        ' A None request or a missing node is refused without raising any event.
        If aCommReq = GuiCommunicationRequest.None Then
            Return False
        End If
        If aSelectedNode Is Nothing Then
            Return False
        End If
        ' Event id 50 carries the node and the request type to the mediator.
        Dim aEventParameter As New CGUIControlEventData(50, aSelectedNode, aCommReq)
        ' A zero result from the mediator counts as not handled.
        If Me.ChangedGUI(aEventParameter, Me) = 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Used to hide Tooltips for buttons
    ''' </summary>
    ''' <returns>
    ''' A Boolean used to hide Tooltips
    ''' </returns>
    <DefaultValue(True)> _
    Public Property ShowToolTips() As Boolean
        Get
            Return Me.m_ShowToolTips
        End Get
        Set(ByVal mShowToolTips As Boolean)
            ' The event fires only on a real change; assigning the current value raises nothing.
            If Me.m_ShowToolTips <> mShowToolTips Then
                Me.m_ShowToolTips = mShowToolTips
                Me.OnShowToolTips(New System.EventArgs())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates wheter to Tooltips should be shown or not
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The class is used in the CCommonGUIColleague
    ''' </used>
    ''' </remarks>
    ''' <param name="e">Arguments for the event</param>
    Protected Overridable Sub OnShowToolTips(ByVal e As System.EventArgs)
        ' Overrides must call this base method, or ShowToolTipsChanged is no longer raised.
        RaiseEvent ShowToolTipsChanged(Me, e)
    End Sub

    ''' <summary>
    ''' send Trace to the events listener 
    ''' at mediator without internal tracing
    ''' </summary>
    ''' <param name="aMessage">The name of the Trace message</param>
    ''' <param name="aMethod">The message method</param>
    ''' <param name="aSeverity">The Trace importance</param>
    Protected Sub Trace(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, _
                        Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Info)
        Me.ChangedGUI(New CGUIControlEventData(aMessage, aMethod, aSeverity), Me)
    End Sub

    ''' <summary>
    ''' creates an external sub view control, according
    ''' to the context of the parent view control
    ''' 
    ''' The Obtained IGUIDataControl must be included into the 
    ''' control tree and must be disposed by the parent.
    ''' </summary>
    ''' <param name="aIExternalControl">The configurated extern control</param>
    ''' <returns>
    ''' Nothing in error case
    ''' </returns>
    Protected Function CreateExternalControl(ByVal aIExternalControl As IGUIExternalControl) As IGUIDataControl
        ' trigger control creation through base class framework
        Dim aCGUIExternalControlEventData As CGUIControlEventData
        ' The event data object is both request and reply: handlers reached through ChangedGUI put
        ' the created control into it. If none does, Nothing is returned.
        aCGUIExternalControlEventData = New CGUIControlEventData(aIExternalControl)

        ' EventID will be set inside the base invocations
        Me.ChangedGUI(aCGUIExternalControlEventData, Me)

        ' return created control
        Return aCGUIExternalControlEventData.IGUIDataControl
    End Function

    ''' <summary>
    ''' Obtains assigned control 
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="aSelTreeNode">The selected Treenode</param>
    ''' <param name="aMessageLabel">The Message Output Area of the screen</param>
    ''' <param name="aName">The name of the extern GUI Control</param>
    ''' <returns>
    ''' The Result of the GUI Control 
    ''' (Nothing in error case)
    ''' </returns>
    Protected Function GetExternGUIControl(ByVal aSelTreeNode As IGUINavigationNode, _
                                           ByVal aMessageLabel As CMsgLabel, _
                                           Optional ByVal aName As String = "View") As IGUIDataControl
        Dim aCursor As Cursor
        ' The current cursor is saved so the Finally block can restore it on every path, including
        ' exceptions.
        aCursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            ' Any exception here is caught below, including one from a Nothing aSelTreeNode or a
            ' failing control creation, so callers get Nothing instead of an exception.
            Return Me.CreateExternalControl(aSelTreeNode.GetExternalControl(aName))
        Catch ex As Exception
            ' The failure is traced even when no message label is given.
            Me.Trace(ex.Message, System.Reflection.MethodBase.GetCurrentMethod())
            If Not aMessageLabel Is Nothing Then
                aMessageLabel.ShowErrorMessage("Cannot access extern control !" & Environment.NewLine & ex.Message _
                                               & Environment.NewLine & Environment.NewLine _
                                               & "Check location of private function assemblies !")
            End If
            Return Nothing
        Finally
            Cursor.Current = aCursor
        End Try
    End Function

    ''' <summary>
    ''' Must be overridden if you want to add your own contents for the activation of the screen
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <param name="blockList">A list of trasfer blocks to consider when preevent handling is completed</param>
    ''' <returns>
    ''' Default is False
    ''' </returns>
    Protected Overridable Function CommonGUIProcess(ByVal blockList As String) As Boolean

    End Function

    ''' <summary>
    ''' Must be overridden if you want to add your own contents for the deactivation of the screen
    ''' (Add your own handling when preEvent Handling is completed)
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The function is used in the derived classes of GUI Views
    ''' </used>
    ''' </remarks>
    ''' <returns>
    ''' Default is 0
    ''' </returns>
    Protected Overridable Function CommonGUIRelease() As Integer

    End Function

#End Region

#Region "IGUIObserver IMPLEMENTATION"
    Private Function IGUIObserver_GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
        ' use of parameter aEvent is not necessary as this handler can be triggered only
        ' through RequestChange() invocation for property aPropertyName and value aNewValue
        Dim aResult As CGUIEventData.eResult
        ' Event id 51 is raised for every observer event; aEvent and aEventParameter are not
        ' inspected.
        Dim aCGUIControlEventData As New CGUIControlEventData(51)
        aResult = Me.ChangedGUI(aCGUIControlEventData, Me)
    End Function

    Private ReadOnly Property IGUIObserver_InvokeId() As String Implements IGUIObserver.InvokeId
        Get
            ' The id is fixed for the life of the instance, so the observer keeps the same id
            ' across registrations.
            Return m_TriggerUpdateID
        End Get
    End Property

    Private Function IGUIObserver_Release() As Integer Implements IGUIObserver.Release
        ' This delegates to the overridable hook, whose base version returns 0.
        Return CommonGUIRelease()
    End Function

#End Region

End Class
