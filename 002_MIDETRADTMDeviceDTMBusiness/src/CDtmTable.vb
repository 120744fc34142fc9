' Table with a Key column and an Entry column that answers lookups by key and exports its rows as
' a key-to-entry Hashtable.
Imports LANTAVIA.Libraries

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTable
    Inherits Model.DataModel.CZenvitecTable

    Private Const KEY As String = "Key"
    Private Const ENTRY As String = "Entry"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aTable As Model.DataModel.CZenvitecTable)
        MyBase.New(aTable)
    End Sub

    Public Function GetEntryByKey(ByVal aKey As String, ByVal aSearchColumn As String) As String
        Dim lEntry As String = String.Empty

        ' GetRefString fills lEntry by reference; if it leaves lEntry untouched, the caller
        ' receives an empty string.
        GetRefString(KEY, aSearchColumn, aKey, lEntry)

        Return lEntry
    End Function

    Public Function GetEntryByKeyAndColumn(ByVal aKey As String, ByVal aColumn As String, ByVal aSearchColumn As String) As String
        Dim lEntry As String = String.Empty

        GetRefString(aColumn, aSearchColumn, aKey, lEntry)

        Return lEntry
    End Function

    Public Function GetEntries(ByVal aIgnoreEmptyKeys As Boolean) As Hashtable
        Dim lEntries As New Hashtable

        Dim i As Integer
        Dim lValue As String
        Dim lKey As String
        For i = 0 To MyBase.RowCount - 1
            lKey = MyBase.GetItemString(i, KEY)
            ' Empty keys are skipped only when aIgnoreEmptyKeys is True; Hashtable.Add throws
            ' ArgumentException on any duplicate key, including a second empty key.
            If lKey <> String.Empty OrElse Not aIgnoreEmptyKeys Then
                lValue = MyBase.GetItemString(i, ENTRY)
                lEntries.Add(lKey, lValue)
            End If
        Next

        Return lEntries
    End Function


End Class
