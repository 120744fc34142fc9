Option Explicit On
Option Strict On

''' <summary>
''' One argument of a private function: a parameter, separator or directory of the device
''' data model as the plug-in sees it.
''' </summary>
Public Interface IFunctionArgument

    ReadOnly Property Comment() As String
    ReadOnly Property CommunicationItem() As String
    ReadOnly Property DataSource() As TDataSource
    ReadOnly Property DefaultValue() As String
    Property DirectoryFlags() As TDirectoryFlags
    Property DoubleValue() As Double
    Property ErrorMessage() As String
    ''' <summary>
    ''' Tokens such as "DISPLAYVALUE" or "VALUELIST"; Nothing for an unknown token.
    ''' </summary>
    Function GetObjectFromToken(ByVal a_strToken As String) As Object
    Property IconIndex() As Integer
    ReadOnly Property ID() As String
    Property IntValue() As Integer
    ReadOnly Property Name() As String
    Property ParameterFlags() As TParameterFlags
    ReadOnly Property Range() As String
    Property SeparatorFlags() As TSeparatorFlags
    ReadOnly Property ShortName() As String
    Property TreeItemFlags() As TTreeItemFlags
    ReadOnly Property Unit() As String
    Property Value() As String

End Interface

''' <summary>
''' Lets the DTM attach an argument before the call and collect what the plug-in changed after it.
''' </summary>
Public Interface IFunctionNotify

    <Flags()> _
    Enum ftEvent
        ftNothing = 0
        ftArgState = 1
        ftArgValue = 2
    End Enum

    Sub Attach(ByVal anUserLevel As Integer)
    Function Detach(ByVal astrClient As String) As ftEvent

End Interface

''' <summary>
''' The DTM side of an argument: the plug-in's view plus attach and detach.
''' </summary>
Public Interface IFunctionArgumentEx
    Inherits IFunctionArgument, IFunctionNotify
End Interface
