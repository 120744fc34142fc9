Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' The device DTM's model mirror below CDtmMirror: the data model's mirror with the online
''' diagnosis the data server starts for the frame (IDtmOnlineDiagnosis.GetDeviceStatus through
''' CDtmServer.ReadDeviceStatus).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CMirror
    Inherits MIDETRA.DTM.Model.DataModel.CMirror

    Protected Sub New(ByVal aServer As MIDETRA.DTM.Model.DataServer.CTransServer)
        MyBase.New(aServer)
    End Sub

    Protected Sub New(ByVal aMirror As CMirror, ByVal aServer As MIDETRA.DTM.Model.DataServer.CTransServer, ByVal aCloneProvider As LANTAVIA.Libraries.Core.ICloneProvider)
        MyBase.New(aMirror, aServer, aCloneProvider)
    End Sub

    ''' <summary>
    ''' Reads the device status parameters (state D) from the device in one transaction under
    ''' the invoke id. False when the model has none or the transaction does not start.
    ''' </summary>
    Public Function DoOnlineDiagnosis(ByVal astrInvokeId As String) As Boolean
        Dim StatusCondition As IProcessObjectSelectCondition = CParameter.GetStateCondition("D", String.Empty)
        Dim TagList As New CProcessTagList
        For i As Integer = 0 To Blocks.Count - 1
            Dim Tags As CProcessTagList = Blocks(i).Tags
            For j As Integer = 0 To Tags.Count - 1
                If StatusCondition.Execute(Tags(j)) Then TagList.Add(Tags(j))
            Next
        Next
        Return ReadTagList(astrInvokeId, TagList)
    End Function

    ''' <summary>
    ''' Reads the tags from the device in one order under the invoke id (no validation). False
    ''' when the list is empty or the order does not start.
    ''' </summary>
    Protected Function ReadTagList(ByVal astrInvokeId As String, ByVal aTagList As CProcessTagList) As Boolean
        Dim Order As COrder = CreateTagListOrder(astrInvokeId, aTagList, False)
        If Order Is Nothing Then Return False
        Return ReadOrder(Order) >= 0
    End Function

    ''' <summary>Writes the tags to the device in one order under the invoke id.</summary>
    Protected Function WriteTagList(ByVal astrInvokeId As String, ByVal aTagList As CProcessTagList) As Boolean
        Dim Order As COrder = CreateTagListOrder(astrInvokeId, aTagList, True)
        If Order Is Nothing Then Return False
        Return WriteOrder(Order) >= 0
    End Function

    Private Function CreateTagListOrder(ByVal astrInvokeId As String, ByVal aTagList As CProcessTagList, ByVal abWrite As Boolean) As COrder
        If aTagList Is Nothing OrElse aTagList.Count = 0 Then Return Nothing
        Dim Order As COrder = TryCast(m_Provider.CreateProcessOrder(), COrder)
        If Order Is Nothing Then Return Nothing
        Order.Init()
        Order.Read = Not abWrite
        Order.Write = abWrite
        aTagList.BuildOrder(Order)
        Order.TransArguments = COrder.PackTransArgs(COrder.eValidateType.voNone, False, False, _
                                                    New MIDETRA.DTM.Model.DataServer.CCommunicationProgress(astrInvokeId))
        Return Order
    End Function

End Class
