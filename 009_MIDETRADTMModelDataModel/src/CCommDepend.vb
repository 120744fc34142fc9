Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' "&amp;P.comm": the parameter as the communication sees it; it resolves to the parameter's value.
''' </summary>
Public Class CCommDepend
    Inherits CParamValueDepend

    Public Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub

    Protected Sub New(ByVal aDepend As CCommDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CCommDepend(Me, aProvider)
    End Function
End Class
