' Holds one text reference into a language table. Parse extracts the key and caches its text,
' SetLanguage refreshes that text from another table, and GetValue hands the cached text out as a
' string value.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'***********************************************************************************************
' Class which is used a function avec reference langue 
' Return the scching langue for the current item
'***********************************************************************************************
Public Class CLangDepend
  Inherits CDependFuncArg

  ''' <summary>
  ''' Empty until Parse succeeds; while it is empty SetLanguage returns False.
  ''' </summary>
  Private m_strKey As String = String.Empty
  Private m_strItem As String = String.Empty

  Public Sub New()
  End Sub

#Region "Resolve as a value"
  ''' <summary>
  ''' Ignores argValues; the result is whatever text the last Parse or SetLanguage stored.
  ''' </summary>
  Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
    Return (New CProcessValue(m_strItem, TypeCode.String))
  End Function

  Public Function Parse(ByVal astrKey As String, ByVal aLanguageTable As CLanguageTable) As Boolean
    ' Perform grammar analisis
    Dim strKey As String = String.Empty
    ' Text that is not a reference returns False and leaves both fields as they were.
    If (Not CZenvitecLanguageTable.IsTextRef(astrKey, strKey)) Then
      Return (False)
    End If
    m_strKey = strKey
    ' When the table lacks the key, the whole reference string, not the extracted key, becomes the
    ' text.
    If (aLanguageTable.Contains(strKey)) Then
      m_strItem = aLanguageTable.GetText(strKey)
    Else
      ' Default value
      m_strItem = astrKey
    End If
    Return (True)
  End Function

  Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable) As Boolean
    If (m_strKey = String.Empty) Then
      Return (False)
    End If
    ' A missing key keeps the previously cached text and reports False.
    If (Not aLanguageTable.Contains(m_strKey)) Then
      Return (False)
    End If
    m_strItem = aLanguageTable.GetText(m_strKey)
    Return (True)
  End Function
#End Region

End Class
