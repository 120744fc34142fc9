Option Explicit On
Option Strict On

Imports LANTAVIA.Libraries.EventLog

Partial Public MustInherit Class CChannelModule

  ''' <summary>
  ''' Fills aList from the rows of aTable: for each row an entry is created from its primary ID and
  ''' initialised from the row; entries whose Init fails are left out. A table that is Nothing has
  ''' no rows and gives an empty list; one that does not open gives False.
  ''' </summary>
  Public Shared Function CreateModuleList(ByVal aTable As CModuleTable, ByVal aList As CEntryList, _
                                          ByVal aCreator As DCreateModuleEntry, ByVal astrDescription As String) As Boolean
    If aTable Is Nothing Then Return True

    If Not aTable.Open() Then
      CTraceLog.TraceError("Error opening the table of {0}", astrDescription)
      Return False
    End If

    Dim nCreated As Integer = 0
    For nRow As Integer = 0 To aTable.Count - 1
      Dim aEntry As CModuleEntry = aCreator(aTable.GetPrimaryId(nRow))
      If aEntry IsNot Nothing AndAlso aEntry.Init(aTable, nRow) Then
        aList.Add(aEntry.ID, aEntry)
        nCreated += 1
      End If
    Next nRow
    CTraceLog.Trace("{0} of {1} {2} created", nCreated, aTable.Count, astrDescription)

    aTable.Close()
    Return True
  End Function

End Class
