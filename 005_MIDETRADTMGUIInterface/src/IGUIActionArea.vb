' The action area's contract: one read-write Hashtable of property entries.
Imports System.Collections

Public Interface IGUIActionArea

    Property PropertyEntries() As Hashtable

End Interface 'IGUIActionArea
