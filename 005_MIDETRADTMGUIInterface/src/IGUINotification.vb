' Callbacks through which a GUI control reaches its host. It can show a message box and get the
' DialogResult back, report exceptions, trace, fetch dictionary texts, and hand parameter edits,
' parameter actions, pre-edit checks and external-control creation back to the host. Message,
' Exception and Trace each take the caller's MethodBase to identify where they were called from.
Imports System.Windows.Forms
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' Interface for GUI message with modul name and error text
''' </summary>
Public Interface IGUINotification

    Function Message(ByVal aMethod As Global.System.Reflection.MethodBase, _
                            ByVal aMsgText As String, _
                            Optional ByVal aTitle As String = Nothing, _
                            Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                            Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Warning, _
                            Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                            Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult

    Sub Exception(ByVal aException As Global.System.Exception, ByVal aMethod As Global.System.Reflection.MethodBase)

    ''' <summary>
    ''' Here the default severity is named Info, while IGUIControl.TraceMessage defaults to
    ''' Information.
    ''' </summary>
    Sub Trace(ByVal aMessage As String, _
              ByVal aMethod As Global.System.Reflection.MethodBase, _
              Optional ByVal aSeverity As Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)

    Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys() As String) As String()

    Sub EditParameter(ByVal aParameter As IGUIParameter, ByVal aValue As String)
    Function DoParameterAction(ByVal aParameter As IGUIParameter) As Boolean
    Function DoPreEdit(ByVal aParameter As IGUIParameter) As Boolean
    ''' <summary>
    ''' Turns an external-control description into an IGUIDataControl that the caller can host.
    ''' </summary>
    Function CreateExternalControl(ByVal aIExternalControl As IGUIExternalControl) As IGUIDataControl

End Interface 'IGUINotification
