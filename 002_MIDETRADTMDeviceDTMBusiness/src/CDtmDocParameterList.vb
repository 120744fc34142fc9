Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' The parameters a function's documentation (print-out) shows: those of the node the GUI asked
''' to print, else of the function's navigation tree; the nodes below it only when the request
''' says so. The list is flat (no directories), in tree order, each parameter once, and holds
''' only parameters visible to the current user.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDocParameterList
    Implements IRTParameterList

    Private m_Parameters As New ArrayList

    Public Sub New(ByVal aPrintRequest As CDtmPrintFunctionCall, ByVal aMirror As CDtmMirror)
        Dim Node As IGUINavigationNode = aMirror.GetGUIPrintNode(aPrintRequest)
        If Node Is Nothing Then Node = aMirror.GetRootGroupOfFunction(CStr(aPrintRequest.FunctionId))
        If Node IsNot Nothing Then AddNode(Node, aPrintRequest.PrintChilds, aMirror.UserLevel)
    End Sub

    Private Sub AddNode(ByVal aNode As IGUINavigationNode, ByVal abChilds As Boolean, ByVal anUserLevel As Integer)
        For Each Item As Object In aNode.GetNodeItems()
            Dim NodeItem As IGUINodeItem = TryCast(Item, IGUINodeItem)
            If NodeItem Is Nothing OrElse Not NodeItem.IsParameter OrElse Not NodeItem.IsVisible(anUserLevel) Then Continue For
            Dim Parameter As IRTParameter = TryCast(NodeItem.GetParameter, IRTParameter)
            If Parameter IsNot Nothing AndAlso Not m_Parameters.Contains(Parameter) Then m_Parameters.Add(Parameter)
        Next
        If Not abChilds Then Return
        For i As Integer = 0 To aNode.ChildNodeCount - 1
            Dim Child As IGUINavigationNode = aNode.ChildNode(i)
            If Child.IsVisible(anUserLevel) Then AddNode(Child, True, anUserLevel)
        Next
    End Sub

#Region "IRTParameterList"

    Public Function First() As IRTParameter Implements IRTParameterList.First
        If m_Parameters.Count = 0 Then Return Nothing
        Return CType(m_Parameters(0), IRTParameter)
    End Function

    ''' <summary>The list has no directories, so no element has children.</summary>
    Public Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.FirstChildOf
        Return Nothing
    End Function

    Public Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.NextOf
        Dim nIndex As Integer = m_Parameters.IndexOf(aCurrent)
        If nIndex < 0 OrElse nIndex + 1 >= m_Parameters.Count Then Return Nothing
        Return CType(m_Parameters(nIndex + 1), IRTParameter)
    End Function

    Public Function Lookup(ByVal aFullName As String) As IRTParameter Implements IRTParameterList.Lookup
        For Each Parameter As IRTParameter In m_Parameters
            If Parameter.FullName = aFullName Then Return Parameter
        Next
        Return Nothing
    End Function

#End Region

End Class
