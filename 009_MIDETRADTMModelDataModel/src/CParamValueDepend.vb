' Wraps one parameter as a value depend so it can serve as a private-function argument, a
' view-property target and a controlling depend. The members that use the held process tag cast it
' to CParameter and work on that single parameter.
#Region "Imports"
Imports System
Imports LANTAVIA.Libraries.ProcessModel
#End Region

Public Class CParamValueDepend
  Inherits CProcessValueDepend
  Implements IPrivateFunctionArg
  Implements IViewProperty
  Implements IControlingDepend

  Public Sub New(ByVal aParam As CParameter)
    MyBase.New(aParam)
  End Sub

  Protected Sub New(ByVal aDepend As CParamValueDepend, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
    MyBase.New(aDepend, aProvider)
  End Sub

  Public Overrides Function SelfClone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.Core.ICloneSource
    Return New CParamValueDepend(Me, aProvider)
  End Function

  Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
    Get
      ' A new argument object is built on each read, so AttachArgs gets one for the current
      ' parameter every time.
      Return New CParamArgument(DirectCast(m_ProcessTag, CParameter))
    End Get
  End Property

  Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
    Get
      Return Nothing
    End Get
  End Property

  Public Overridable Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
    Dim param As CParameter = DirectCast(m_ProcessTag, CParameter)
    param.SetEnabled(astrProperty, abValue)
  End Sub

  Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
    Get
      ' A one-element array holding the only parameter this depend controls.
      Dim arr(0) As CParameter   ' [20.09.04]

      arr(0) = DirectCast(m_ProcessTag, CParameter)
      Return arr
    End Get
  End Property

End Class
