' Column names of the GUI directory tables: View for the application area and
' ViewIdentAreaSpecific for the action area.
Option Explicit On
Option Strict On

Namespace Remoting.DirectoryTable

Public Module ViewColumns

    'TableNames.DTM_GUI_APP_AREA
    Public Const VIEW As String = "View"

    'TableNames.DTM_GUI_ACT_AREA
    Public Const VIEW_IDENTAREASPECIFIC As String = "ViewIdentAreaSpecific"

End Module 'ViewColumns

End Namespace
