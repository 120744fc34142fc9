Imports System.Windows.Forms

''' <summary>
''' The members are numbered from 0 in declaration order.
''' </summary>
Public Enum UpdateDataAction

    DataModel

    ''' <summary>
    ''' Only apply data to data model, no transfering
    ''' </summary>
    Apply

    SetCommunication

End Enum

''' <summary>
''' GuiDataControl behavior interface
''' </summary>
Public Interface IGUIDataControl

    ReadOnly Property IsExternal() As Boolean
    ReadOnly Property FormControl() As Control

    ''' <summary>
    ''' The language is passed as a string here, while IGUIMirror uses integer language ids.
    ''' </summary>
    Sub SetLanguage(ByVal astrLanguage As String)
    Function Close() As Boolean

    Function UpdateData(ByVal aUpdateAction As UpdateDataAction) As Boolean
End Interface
