' Adapts the runtime function manager to this device DTM by answering the FDT container's requests
' for function lists, a function's ActiveX GUI type, printable documentation XML and invocation of
' the file load and save functions. Function metadata comes from a cache keyed by function id,
' which GetFunctionsXML fills for one operation phase at a time. GetFunctionInfo rebuilds that
' cache whenever a call arrives for a different phase than the one last built, and both the GUI
' path and the documentation path go through it. Documentation uses the data server that owns a
' print request, trying the main server first and then its sub servers, and renders that server's
' parameters.
Imports System.Windows.Forms
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmFunctionMan
    Inherits CRTFunctionMan

#Region "Private certain methods"

    ''' <summary>
    ''' Phase for which the function cache was last built with non-empty output; it starts at 0, so
    ''' a first call for any other phase triggers a rebuild in GetFunctionInfo.
    ''' </summary>
    Private m_LastOpPhase As CRTOperationPhase.RTDtmOperationPhase = 0

#End Region

#Region "Constructor"
    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Attempt to locate a type implementing the IDtmActiveXControl interface in the assembly containing the DtmInterface.
    ''' </summary>
    ''' <returns>The first type implementing the said interface, otherwise Nothing.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As System.Type
        Dim funcInfo As CRTFunctionInfo = GetFunctionInfo(aFuncCall)
        ' Rejects unknown functions, a cached entry whose id differs from the request, and
        ' functions without a GUI.
        If funcInfo Is Nothing OrElse funcInfo.FunctionId <> aFuncCall.FunctionId OrElse Not funcInfo.HasGui Then
            Return Nothing
        End If

        ' Every type in the assembly that defines the DtmInterface object is scanned, and the
        ' first one in GetTypes order that lists IDtmActiveXControl among its interfaces is
        ' returned.
        Dim typeList() As System.Type = RTContext.DtmInterface.GetType.Assembly.GetTypes()

        For Each currType As System.Type In typeList
            If Array.IndexOf(currType.GetInterfaces(), GetType(Jigfdt.Fdt100.IDtmActiveXControl)) <> -1 Then
                ' Object found
                Return currType
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String
        ''3) Print out parameters
        ''3a) Get print functions for devices
        Dim docParamList As IRTParameterList
        Dim dtmdm As CDtmDataModel = DirectCast(Me.RTContext.DataModel, CDtmDataModel)
        Dim createServer As CDtmServer = DirectCast(dtmdm.GetDataServer(CProcessTransServer.MainServerId), CDtmServer)
        Dim masterServer As CDtmServer = DirectCast(createServer, CDtmServer)
        'PRQA S 3704 2
        Dim prFCall As CDtmPrintFunctionCall
        ' A print request registered on the main server's mirror is preferred; if there is none,
        ' the first sub server that has one becomes the server whose parameters are documented.
        prFCall = masterServer.DtmMirror.GetGUIPrintRequest(aFuncCall.FunctionId)
        If prFCall Is Nothing Then
            Dim subs() As CProcessTransServer = CType(createServer, CProcessTransServer).GetSubServers()
            For Each aSubServer As CDtmServer In subs
                prFCall = aSubServer.DtmMirror.GetGUIPrintRequest(aFuncCall.FunctionId)
                If prFCall IsNot Nothing Then
                    masterServer = aSubServer
                    Exit For
                End If
            Next
        End If

        Dim funcInfo As CRTFunctionInfo = GetFunctionInfo(aFuncCall)
        If funcInfo Is Nothing OrElse funcInfo.FunctionId <> aFuncCall.FunctionId OrElse Not funcInfo.Printable Then
            Return String.Empty
        End If
        'PRQA S 3200,3202,2007,2023 32
        If (CRTFunctionCall.IsOnlineApplicationId(funcInfo.ApplicationId) AndAlso masterServer Is createServer) Then

            If RTContext.DisplayMessage(masterServer.DtmMirror.GetDictonaryText("Dtm.Dialog.PrintOutdatedOnlineParams"), , MessageBoxButtons.OKCancel, _
                                     MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Cancel Then
                Return String.Empty
            End If
        End If

        ' When no print request is registered, a plain one is built from the incoming call with
        ' children included.
        If prFCall Is Nothing Then
            prFCall = New CDtmPrintFunctionCall(aFuncCall)
            prFCall.PrintChilds = True
        End If

        ' The parameter list and the dictionary both come from the chosen server's mirror, and the
        ' XML root element is named DTMDoc.
        docParamList = New CDtmDocParameterList(prFCall, masterServer.DtmMirror)

        Dim xmlBuilder As New CRTDtmDocumentation()

        Return xmlBuilder.CreateXML(Me.RTContext, "DTMDoc", docParamList)
    End Function

    '-----------------------------------------------------------------------
    Public Overrides Function GetFunctionsXML(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String
        Dim strXML As String = Me.m_DtmFunctions.CreateXML(Me.RTContext, "DTMFunctions", aOpPhase)
        ' The phase is remembered only when the output is non-empty, so a phase that yields
        ' nothing is rebuilt on every GetFunctionInfo call.
        If strXML <> "" Then
            Me.m_LastOpPhase = aOpPhase
        End If

        Return strXML
    End Function

    '-----------------------------------------------------------------------
    Public Overrides Function InvokeFunctionRequest(ByVal aInvokeId As String, _
                                                    ByVal aFuncCall As CRTFunctionCall) As Boolean
        Dim bRet As Boolean = False

        ' Reads the cache directly, without the phase refresh that GetFunctionInfo performs.
        Dim funcInfo As CRTFunctionInfo = Me.DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId)

        'PRQA S 3200,3201c,3363,2001,2015 18
        Select Case funcInfo.Name
            Case "LoadDataFromFile"
                bRet = CRTDtmParamPersist.LoadDataFromFile(Me.RTContext, "", True)
            Case "SaveDataToFile"
                bRet = CRTDtmParamPersist.SaveDataToFile(Me.RTContext, "", True)
        End Select

        ' The container is notified of the result for every invoke id before returning, including
        ' functions this method does not handle.
        Me.RTContext.FDTContainer.OnInvokedFunctionFinished(aInvokeId, bRet)

        Return bRet
    End Function

    Public Function GetFunctionInfo(ByVal aFuncCall As CRTFunctionCall) As CRTFunctionInfo
        ' Rebuilds the cache when the call's phase differs from the last one; for example, with a
        ' last phase of 0, a call for another phase runs GetFunctionsXML first.
        If aFuncCall.OperationPhase <> Me.m_LastOpPhase Then
            GetFunctionsXML(aFuncCall.OperationPhase)
        End If
        Return m_DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId)
    End Function

#End Region

End Class
