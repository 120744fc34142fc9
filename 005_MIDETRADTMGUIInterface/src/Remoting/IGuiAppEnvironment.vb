' Services of the host application for the GUI. They are a message box with the same optional
' parameters as IGUINotification.Message but without a MethodBase, error logging, the application
' path, configuration lookup, a flag and a label.
Imports System.Windows.Forms

Namespace Remoting

    Public Interface IGUIAppEnvironment

        Function DisplayMessage(ByVal aMsgText As String, _
                                Optional ByVal aTitle As String = Nothing, _
                                Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                                Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Warning, _
                                Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult

        Sub LogErrorMessage(ByVal aMsgText As String)

        ReadOnly Property ApplicationPath() As String

        ''' <summary>
        ''' Takes a fallback value alongside the key and returns an untyped Object.
        ''' </summary>
        Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object

        ReadOnly Property PrivateDialogEnabled() As Boolean

        ReadOnly Property AppropriateGuiLabel() As String

    End Interface 'IGUIAppEnvironment

End Namespace
