Option Explicit On
Option Strict On

Imports System.Windows.Forms

''' <summary>
''' What the DTM offers a private function besides its arguments.
''' </summary>
Public Interface IAppEnvironment

    ReadOnly Property AppPath() As String
    ReadOnly Property AppropriateGuiLabel() As String
    ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl
    ReadOnly Property Communication() As ICommunication
    ReadOnly Property CurrentAction() As TCurrentAction
    ''' <summary>
    ''' The result's type depends on the token (a String array or an IDictionary for example);
    ''' Nothing for an unknown token.
    ''' </summary>
    Function GetObjectFromToken(ByVal a_strToken As String) As Object
    Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object
    ReadOnly Property Language() As String
    ReadOnly Property OperationPhase() As TOperationPhase
    ReadOnly Property PrivateDialogEnabled() As Boolean
    Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, _
                         ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
    ReadOnly Property SystemTag() As String
    ReadOnly Property UserLevel() As Integer
    ReadOnly Property VersionInformationName() As String

End Interface

''' <summary>
''' The frame application's remote control as handed to a private function.
''' </summary>
Public Interface IApplicationRemoteControl
End Interface

''' <summary>
''' A private function's screen. Its entry point is a public static method
''' (IFunctionArgument(), IAppEnvironment) that returns it.
''' </summary>
Public Interface IExternGUIControl

    ''' <summary>
    ''' Raised when the control has new data for the DTM.
    ''' </summary>
    Event updateDataEvent As UpdateDataEventHandler

    ReadOnly Property ExternControl() As Control
    ReadOnly Property Locked() As Boolean
    Function Close() As Boolean
    Sub SetLanguage(ByVal a_strLanguage As String)
    Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
    Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)

End Interface
