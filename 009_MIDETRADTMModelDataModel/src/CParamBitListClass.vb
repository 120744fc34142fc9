' Handles an enum parameter whose list entries are bit numbers: each depend table row pairs a bit
' number in the value column with a label. GetSelectTable filters rows by testing 2 raised to the
' bit number against a raw-domain range. GetRawDispValues spreads the selected labels into arrays
' indexed by bit number. ResolveViewProperties sets each row's view state from whether its bit is
' set in the tag value. Format and Parse treat the value as a plain integer.
Imports IXRIRIO.CommonTools2
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'*************************************************************
'*** Attention ***
'*** Cette Classe sert de base pour traiter les paramétres 
'**** de type ENUM de la base de donnée.
'*************************************************************
Public Class CParamBitListClass
  Inherits CParamListClass

  ''' <summary>
  ''' Highest bit number GetRawDispValues accepts, matching the top bit a Long mask addresses in
  ''' ResolveViewProperties.
  ''' </summary>
  Private Const MAX_BITRAWVALUE As Integer = 63

  Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
    MyBase.New(aParam, astrProperty, aEdit, aConv)
  End Sub

  Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, _
   ByVal aParser As IDependParseProvider)
    MyBase.New(aParam, astrProperty, aEdit, aConv, aParser)
  End Sub

  Protected Sub New(ByVal aDepend As CParamBitListClass, ByVal aProvider As ICloneProvider)
    MyBase.New(aDepend, aProvider)
  End Sub

#Region "Diverse ..."

  ' Data access
  Protected Overrides ReadOnly Property ClassName() As String
    Get
      Return ("PARAMBITLIST")
    End Get
  End Property

  ' SPECIFIC FOR BIT TABLE
  ' aRange on raw domaine; aRawValue[] and aDisplayValues[] arrays are set to 
  ' size m_DependTable.RowCount. aRawValues[] and aDisplayValues[] can be swapped if label occurs first 
  ' returned raw values are ordered in the same oreder as labels
  ' returned array sizes are set to the number of returned raw values
  Protected Overrides Function GetSelectTable(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, _
      ByRef aDisplayValues() As CProcessDepend) As Integer
    If (m_DependTable Is Nothing) Then
      Return (0)
    End If
    Dim nCountValues As Integer = 0
    ' The caller's arrays must hold at least RowCount slots; GetRawDispValues sizes them that way
    ' before calling.
    For nRowIndex As Integer = 0 To (m_DependTable.RowCount - 1)
      ' Build the value
      Dim ValueDepend As CProcessDepend = m_DependTable.GetDepend(nRowIndex, m_ValueCol)
      Dim CurRawValue As CProcessValue = ValueDepend.Value
      Dim RangeValue As CProcessValue = CurRawValue
      If CurRawValue IsNot Nothing Then
        Dim nBitValue As Integer = 0
        If CurRawValue.GetConvertValue(nBitValue) <> CVariantValue.eConvertValue.conv_error Then
          ' The range is tested on the bit's weight, not its number: a row with bit 3 is tested as
          ' 8, so a range of 1 to 8 keeps bits 0 to 3. A value that fails conversion is tested as
          ' it stands.
          RangeValue = New CProcessValue(Math.Pow(2, nBitValue))
        End If
      End If
      If aRange.IsBetween(RangeValue) Then
        ' Kept rows are packed from index 0 in table order, and the stored raw value stays the bit
        ' number.
        aRawValues(nCountValues) = CurRawValue
        aDisplayValues(nCountValues) = m_DependTable.GetDepend(nRowIndex, m_LabelCol)
        nCountValues = nCountValues + 1
      End If
    Next
    Return (nCountValues)
  End Function

  ' NOTE: return empty string only if aValue is empty
  Public Overrides Function Format(ByVal aValue As CProcessValue, _
   ByVal aParameter As CParameter) As String
    Dim lValue As Long = 0
    ' Any value convertible to Long is shown in plain decimal, without the edit format; a failed
    ' conversion gives an empty string.
    If aValue.GetConvertValue(lValue) = CVariantValue.eConvertValue.conv_error Then
      Return String.Empty
    End If
    Return (lValue.ToString())
  End Function

  ' NOTE: return empty string only if m_ProcessTag.Value is empty
  Public Overrides Function Format(ByVal aParameter As CParameter) As String
    Dim strCurChar As String = MyBase.Format(aParameter)

    Return (Format(m_ProcessTag.Value, aParameter))
  End Function

  Public Overrides Function Parse(ByVal astrValue As String, _
   ByVal aParameter As CParameter) As CProcessValue
    Dim ProcessValue As New CProcessValue(aParameter.DataType)
    If (ProcessValue.SetConvertValue(astrValue) = CVariantValue.eConvertValue.conv_error) Then
      Return (CProcessValue.Empty)
    End If
    ' An out-of-range number parses to Empty, just as unreadable text does.
    If (Not aParameter.CheckRange(ProcessValue, CValueInterval.Empty)) Then
      Return (CProcessValue.Empty)
    End If
    Return (ProcessValue)
  End Function

  ' For list parameter: returns all mute/display values
  ' aRange is on raw domaine
  Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, _
   ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As String) As Boolean
    If (m_DependTable Is Nothing) Then
      Return (False)
    End If

    Dim Values(m_DependTable.RowCount - 1) As CProcessValue
    Dim RangeDepends(m_DependTable.RowCount - 1) As CProcessDepend

    Dim nCountValues As Integer = GetSelectTable(aRange, Values, RangeDepends)
    If (nCountValues <= 0) Then
      Return (False)
    End If

    Dim Max As CProcessValue = New CProcessValue(Values(0), TypeCode.Int64)
    For nIndex As Integer = 1 To (nCountValues - 1)
      Max = CProcessValue.Max(Max, New CProcessValue(Values(nIndex), Max.DataType))
    Next

    Dim nMaxValue As Integer = 0
    If (Max.GetConvertValue(nMaxValue) = CVariantValue.eConvertValue.conv_error) Then
      Return (False)
    End If

    ' The largest selected bit fixes the array size; above 63 the method returns False and leaves
    ' the caller's arrays as they were.
    If (nMaxValue > MAX_BITRAWVALUE) Then
      Return (False)
    End If

    ' Both arrays get nMaxValue + 1 slots, and slots for unselected bits stay Nothing: selected
    ' bits 0, 2 and 5 give six slots, with 1, 3 and 4 empty.
    ReDim aRawValues(nMaxValue)
    ReDim aDisplayValues(nMaxValue)

    Dim nValue As Integer = 0
    Dim nIndexValue As Integer = 0
    For nIndex As Integer = 0 To (nCountValues - 1)
      Max = Values(nIndex)
      ' Build the value
      If Max.GetConvertValue(nValue) <> CVariantValue.eConvertValue.conv_error Then
        aRawValues(nValue) = Values(nIndex)
        ' If two rows share a bit number, the later row's entries overwrite the earlier ones.
        aDisplayValues(nValue) = RangeDepends(nIndex).Value.ToString
      End If
    Next
    Return (True)
  End Function

  Public Overrides Function ResolveViewProperties() As Integer
    ' Returns 0 on every path; only tables that carry view properties are changed.
    If ((m_DependTable Is Nothing) OrElse (Not (m_DependTable.IsViewProperty))) Then
      Return (0)
    End If

    Dim lValue As Long
    Dim nRowIndex As Integer
    Dim ViewValue, ValidValue As CProcessValue
    Dim TagValue As CProcessValue = m_ProcessTag.Value

    lValue = 0
    If (TagValue.GetConvertValue(lValue) = CVariantValue.eConvertValue.conv_error) Then
      Return (0)
    End If

    ViewValue = New CProcessValue(CLng(0), TypeCode.Int16)
    ValidValue = New CProcessValue(CLng(1), TypeCode.Int16)

    For nRowIndex = 0 To (m_DependTable.RowCount - 1)
      Dim Depend As CProcessDepend = m_DependTable.GetDepend(nRowIndex, m_ValueCol)
      Dim ValueDepend As CProcessDepend = Depend
      Dim nValue As Integer = 0
      If ValueDepend.Value.GetConvertValue(nValue) <> CVariantValue.eConvertValue.conv_error Then
        Dim NewValue As CProcessValue
        ' A tag value of 5 (binary 101) gives 1 to the rows for bits 0 and 2 and 0 to the row for
        ' bit 1; rows whose bit number does not convert are skipped.
        If ((lValue And (1L << nValue)) = 0) Then
          NewValue = ViewValue
        Else
          NewValue = ValidValue
        End If
        m_DependTable.ResolveViewProperties(nRowIndex, NewValue)
      End If
    Next
    Return (0)
  End Function
#End Region

#Region "Need for Parameter class"
  ' Implementing ICloneSource
  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CParamBitListClass(Me, aProvider))
  End Function
#End Region

End Class
