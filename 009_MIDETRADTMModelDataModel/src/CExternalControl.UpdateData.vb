Option Strict On
Option Explicit On

Imports MIDETRA.DTM.PrivateFunctions

Partial Public Class CExternalControl
    ''' <summary>
    ''' Exchanges the data between the hosted control and the model through the function's
    ''' arguments: aaExCtrlUpdateDataFrom takes the control's data into the model, any other
    ''' action gives the model's data to the control. False without a control or when the
    ''' exchange fails.
    ''' </summary>
    Public Function UpdateData(ByVal aAction As CCallContext.eAction) As Boolean
        If m_Control Is Nothing OrElse m_FunctionDepend Is Nothing Then
            Return False
        End If
        Dim lUpdate As CPrivateFunction.PrivFuncDelegate
        If aAction = CCallContext.eAction.aaExCtrlUpdateDataFrom Then
            lUpdate = AddressOf m_Control.UpdateDataFromExternalControl
        Else
            lUpdate = AddressOf m_Control.UpdateDataToExternalControl
        End If
        Return m_FunctionDepend.Update(lUpdate, aAction, m_GuiId)
    End Function
End Class
