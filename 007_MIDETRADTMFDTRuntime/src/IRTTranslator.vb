Imports System.Runtime.InteropServices

'''<summary>
'''  Provides an interface for DTMs to access categorised text entries
'''  in the DTM translation file(s)
'''</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTTranslator
  'Obtain the text entry aValue for a given category aCategory and key aKey.
  'Return:  TRUE  -> Text entry was found and text has been returned in aValue
  '         FALSE -> Lookup in dictionary failed for the given translation key
  Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean

  'Build a dictionary key for use in translation dictionary.
  'Return:  TRUE:   Dictionary key has been produced successfully
  '         FALSE:  No appropriate dictionary key found for given arguments
  Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean
End Interface
