' Presents a parameter's value as text, letting the inherited conversion hook try first in each
' direction. Raw-to-display runs pass True to DoIfConversionFunction and display-to-raw runs pass
' False. When the hook returns no depend, the value it produced is used directly; otherwise Format
' and Parse fall back to the base class.
#Region "Imports"
Imports System
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.CoreCompare
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
#End Region

Public Class CParamStringClass
  Inherits CParameterClass

  Protected Sub New(ByVal aDepend As CParamStringClass, ByVal aProvider As ICloneProvider)
    MyBase.New(aDepend, aProvider)
  End Sub
  Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, _
    ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
    MyBase.new(aParam, astrProperty, aEdit, aConv)
  End Sub

  Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
    Dim serr As String
    Dim PrcValue As CProcessValue = CProcessValue.Empty
    Dim ifDepend As CProcessDepend

    ' When a depend comes back, the raw tag value replaces PrcValue. Either way the result is
    ' rendered with ToPrecisionString and typed as String.
    ifDepend = DoIfConversionFunction(m_ProcessTag.Value, True, PrcValue)
    If Not ifDepend Is Nothing Then
      PrcValue = m_ProcessTag.Value
    End If
    serr = PrcValue.ToPrecisionString
    Return New CProcessValue(serr, TypeCode.String)

  End Function

  Protected Overrides ReadOnly Property ClassName() As String
    Get
      Return "_STRING"
    End Get
  End Property

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return New CParamStringClass(Me, aProvider)
  End Function

  Public Overrides Function Format(ByVal aValue As LANTAVIA.Libraries.ProcessModel.CProcessValue, ByVal aParameter As CParameter) As String
    Dim dInvString As CProcessValue
    Dim ifDepend As CProcessDepend

    dInvString = CProcessValue.Empty
    ' Nothing from the hook means it produced the display value itself. That value is returned as
    ' plain text without base formatting.
    ifDepend = DoIfConversionFunction(aValue, True, dInvString)
    If ifDepend Is Nothing Then
      Return dInvString.ToString
    End If
    Return MyBase.Format(aValue, aParameter)

  End Function

  Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As LANTAVIA.Libraries.ProcessModel.CProcessValue
    Dim PrcValue As CProcessValue
    Dim StrValue As CProcessValue
    Dim ifDepend As CProcessDepend

    StrValue = New CProcessValue(astrValue, TypeCode.String)
    '4.80
    PrcValue = CProcessValue.Empty
    ' The input is wrapped as a String value so the hook can convert display to raw. Only when the
    ' hook returns a depend does the base Parse receive the original text.
    ifDepend = DoIfConversionFunction(StrValue, False, PrcValue)
    If ifDepend Is Nothing Then
      Return PrcValue
    End If
    Return MyBase.parse(astrValue, aParameter)
  End Function
End Class
