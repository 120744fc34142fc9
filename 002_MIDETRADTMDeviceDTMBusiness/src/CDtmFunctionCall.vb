<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmFunctionCall
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall

#Region "Members"
    Private m_FunctionCall As MIDETRA.DTM.FDT.Runtime.CRTFunctionCall = Nothing
    Private m_DtmFunctions As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions = Nothing
#End Region

#Region "Constructor"
    ' It is possible to check the tooltip, status and state before the object exists in the marshal domain 
    ' so create a local object
    Public Sub New(ByVal aRtContext As FDT.Runtime.CRTContext, ByVal astrFunctionCall As String)
        ' If ReadXML fails, the call stays as constructed and no application id is resolved.
        m_FunctionCall = New FDT.Runtime.CRTFunctionCall
        m_DtmFunctions = aRtContext.FunctionMan.DtmFunctions
        If m_FunctionCall.ReadXML(astrFunctionCall, aRtContext) Then
            ' An id of 0 is replaced by the cached function's application id when that info
            ' exists. Otherwise it stays 0, and IsOnline is evaluated with 0.
            If m_FunctionCall.ApplicationID = 0 Then
                ' if application id is not defined, use the implemented function ids
                Dim lFunctionInfo As FDT.Runtime.CRTDtmFunctions.CRTFunctionInfo
                lFunctionInfo = m_DtmFunctions.GetCachedFunctionInfo(m_FunctionCall.FunctionId)
                If Not lFunctionInfo Is Nothing Then
                    m_FunctionCall.ApplicationID = lFunctionInfo.ApplicationId
                End If
            End If
        End If
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property FunctionId() As Integer Implements GUI.Interface.Remoting.IGUIFunctionCall.FunctionId
        Get
            Return m_FunctionCall.FunctionId
        End Get
    End Property

    Public ReadOnly Property IsOnline() As Boolean Implements GUI.Interface.Remoting.IGUIFunctionCall.IsOnline
        Get
            Return FDT.Runtime.CRTFunctionCall.IsOnlineApplicationId(m_FunctionCall.ApplicationID)
        End Get
    End Property
#End Region

End Class
