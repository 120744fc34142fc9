' Keeps an ordered, string-keyed store in two parallel ArrayLists whose positions always match:
' Add appends to both, Clear empties both, and SetValue changes only an existing slot. Lookups
' scan the key list with Equals, so keys are case-sensitive and lookup cost grows with size.
' Enumeration yields the keys in insertion order.
Imports System.Collections
<Serializable()> Public Class CDictionaryStream
  Inherits CMessageStream

#Region "Member variables"
  Private m_Keys As ArrayList = Nothing
  Private m_Values As ArrayList = Nothing
#End Region 'Member variables

#Region "Constructor"
  Public Sub New()
    m_Keys = New ArrayList
    m_Values = New ArrayList
  End Sub
#End Region 'Constructor

#Region "Overridables"
  ''' <summary>
  ''' Returns Nothing both for a missing key and for a stored Nothing; Contains tells the two cases
  ''' apart.
  ''' </summary>
  Default Protected Overrides ReadOnly Property Item(ByVal astrKey As String) As Object
    Get
      Dim nIndex As Integer = m_Keys.IndexOf(astrKey)
      If nIndex <> -1 Then Return m_Values(nIndex)
      Return Nothing
    End Get
  End Property

  Public Overrides Sub Clear()
    m_Keys.Clear()
    m_Values.Clear()
  End Sub

  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return m_Keys.Count
    End Get
  End Property

  ''' <summary>
  ''' Rejects a duplicate key by returning False and keeping the first value in place.
  ''' </summary>
  Public Overrides Function Add(ByVal astrKey As String, ByVal aValue As Object) As Boolean
    If m_Keys.Contains(astrKey) Then Return False
    m_Keys.Add(astrKey)
    m_Values.Add(aValue)
    Return True
  End Function

  Public Overrides Function Contains(ByVal astrKey As String) As Boolean
    Return m_Keys.Contains(astrKey)
  End Function

  ''' <summary>
  ''' Returns Nothing for an out-of-range index rather than throwing.
  ''' </summary>
  Public Overrides Function GetKey(ByVal anIndex As Integer) As String
    If anIndex >= 0 AndAlso anIndex < Count Then
      Return CStr(m_Keys(anIndex))
    End If
    Return Nothing
  End Function

  Public Overrides Function GetValue(ByVal anIndex As Integer) As Object
    If anIndex >= 0 AndAlso anIndex < Count Then
      Return m_Values(anIndex)
    End If
    Return Nothing
  End Function

  Public Overrides Function GetValue(ByVal astrKey As String) As Object
    Dim nIndex As Integer = m_Keys.IndexOf(astrKey)
    If nIndex = -1 Then Return Nothing
    Return m_Values(nIndex)
  End Function

  ''' <summary>
  ''' Never adds an entry: an unknown key returns False.
  ''' </summary>
  Public Overrides Function SetValue(ByVal astrKey As String, ByVal aValue As Object) As Boolean
    Dim nIndex As Integer = m_Keys.IndexOf(astrKey)
    If nIndex = -1 Then Return False
    m_Keys(nIndex) = astrKey
    m_Values(nIndex) = aValue
    Return True
  End Function

  ''' <summary>
  ''' Enumerates keys only; values are fetched with GetValue.
  ''' </summary>
  Public Overrides Function GetEnumerator() As IEnumerator
    Return m_Keys.GetEnumerator()
  End Function

#End Region 'Overridables

End Class 'CDictionaryStream
