' Converts a parameter between raw and display values, either through the inherited conversion
' hook or by linear scaling with the value of the depend that hook returns. DoConversion picks the
' path and reports through abScaled whether scaling was chosen. GetValue and Format then run
' scaled results through the base formatter. Parse converts display text back and retypes the
' result to the process tag's data type.
#Region "Imports"
Imports System
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.CoreCompare
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel

#End Region

Public Class CParamValueClass
  Inherits CParameterClass

  Protected Sub New(ByVal aDepend As CParamValueClass, ByVal aProvider As ICloneProvider)
    MyBase.New(aDepend, aProvider)
  End Sub
  Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, _
    ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
    MyBase.new(aParam, astrProperty, aEdit, aConv)
  End Sub
  ''' <summary>
  ''' Raw to display multiplies by the factor and display to raw divides. Raw 250 with factor 0.1
  ''' shows 25, and 25 parses back to 250. Display results are Double; raw results keep aValue's data type.
  ''' </summary>
  Protected Function DoScaling(ByVal aValue As CProcessValue, ByVal aConvFactor As CProcessValue, ByVal abRawToDisplay As Boolean) As CProcessValue
    Dim srcVal As Double = 0
    Dim srcFactor As Double = 1

    ' Empty values pass through unscaled. So do values that GetConvertValue cannot turn into a
    ' Double (result 0).
    If aValue.IsEmpty Then Return aValue
    If aValue.GetConvertValue(srcVal) = 0 Then Return aValue
    ' ConvFactor ist nicht initialisiert oder als Null bei einer MappedStringList ??
    If (Not aConvFactor.IsEmpty) Then
      If (Not aConvFactor.IsString) OrElse (Not aConvFactor.IsNull) Then
        aConvFactor.GetConvertValue(srcFactor)
      End If
    End If
    If abRawToDisplay Then
      srcVal = srcVal * srcFactor
    Else
      ' Only the display-to-raw direction divides. A zero factor is traced and yields Empty
      ' instead of being used as a divisor.
      If srcFactor = 0 Then
        CTraceLog.TraceError("Parameter divison by zero at conversion")
        Return CProcessValue.Empty
      End If
      srcVal = srcVal / srcFactor
    End If
    If abRawToDisplay Then Return New CProcessValue(srcVal, TypeCode.Double)
    Return New CProcessValue(srcVal, aValue.DataType)
  End Function

  Protected Function DoConversion(ByVal aValue As CProcessValue, ByVal abRawToDisplay As Boolean, ByRef abScaled As Boolean) As CProcessValue
    Dim ifDepend As CProcessDepend
    Dim PrcValue As CProcessValue
    Dim ConvFactor As CProcessValue

    PrcValue = CProcessValue.Empty
    ' With no depend from the hook, its value is final and abScaled is False. Otherwise the
    ' depend's value is the factor and abScaled is True, even when that factor is empty and aValue
    ' comes back untouched.
    ifDepend = DoIfConversionFunction(aValue, abRawToDisplay, PrcValue)
    If ifDepend Is Nothing Then
      abScaled = False
      ' PrcValue ist bei Umrechnungsfehler Nothing ?
      Return PrcValue
    End If
    ConvFactor = ifDepend.Value
    abScaled = True
    If ConvFactor.IsEmpty Then Return aValue
    Return DoScaling(aValue, ConvFactor, abRawToDisplay)
  End Function

  Protected Overloads Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
    Dim value As CProcessValue
    Dim abScaled As Boolean

    value = DoConversion(m_ProcessTag.Value, True, abScaled)
    ' Scaled values become base-formatted text with no parameter context. Unscaled hook results
    ' are returned as produced.
    If abScaled Then Return New CProcessValue(MyBase.Format(value, Nothing), TypeCode.String)
    Return value
  End Function

  Protected Overrides ReadOnly Property ClassName() As String
    Get
      Return "VALUE"
    End Get
  End Property

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return New CParamValueClass(Me, aProvider)
  End Function

  Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
    Dim cvValue As CProcessValue
    Dim abScaled As Boolean

    cvValue = DoConversion(aValue, True, abScaled)
    If abScaled Then Return MyBase.Format(cvValue, aParameter)
    Return cvValue.ToString
  End Function

  Public Overloads Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As LANTAVIA.Libraries.ProcessModel.CProcessValue
    Dim value As CProcessValue
    Dim abScaled As Boolean
    Dim invValue As CProcessValue

    invValue = New CProcessValue(astrValue, TypeCode.String)
    value = DoConversion(invValue, False, abScaled)
    ' abScaled is not consulted. Whichever path ran, the result is rebuilt with the process tag's
    ' data type; for example, display "25" with factor 0.1 becomes 250 in that type.
    Return New CProcessValue(value, m_ProcessTag.DataType)
  End Function

End Class
