' Opens the tree table, whose physical name the version table resolves from the TREE main type,
' and reads its columns row by row as strings. LOCKED, WRITE, READ, PRINTABLE and EXPANDED carry
' the same names the view properties use. Select keeps results in this type so the accessors still
' apply.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase
Imports IXRIRIO

Public Class CZenvitecTreeTable : Inherits CZenvitecVerDependTable

	''' <summary>
	''' Column names as they appear in the table.
	''' </summary>
	Public Const PARENTID As String = "Parent ID"
 Public Const ITEMID As String = "Item ID"
 Public Const FROMTABLE As String = "From Table"
	Public Const LOCKED As String = "LOCKED"
	Public Const WRITE As String = "WRITE"
	Public Const READ As String = "READ"
 Public Const HELPID As String = "HelpID"

 Public Const PRINTABLE As String = "PRINTABLE"
 Public Const EXPANDED As String = "EXPANDED"

	Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Wraps an existing data table; Select uses it to keep filtered rows typed.
	''' </summary>
	Protected Sub New(ByVal aTable As TurboDataSet.CTurboDataTable)
		MyBase.new(aTable)
	End Sub

	''' <summary>
	''' Both overloads go through OpenTypeOf, which maps TREE to the current version's table name.
	''' </summary>
	Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean

		Return OpenTypeOf(aDatabase, TREE)
	End Function
	Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean

		Return OpenTypeOf(aModelDatabase, TREE)
	End Function

 ''' <summary>
 ''' Shadows the base Select so the filtered rows come back as a CZenvitecTreeTable with the tree
 ''' accessors.
 ''' </summary>
 Public Shadows Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CZenvitecTreeTable

  Return New CZenvitecTreeTable(MyBase.Select(aCondition, astrSortColumn).TurboDataTable)
 End Function

	''' <summary>
	''' Each accessor returns the named column of row anRow as a string.
	''' </summary>
	Public Function GetParentID(ByVal anRow As Integer) As String

		Return GetItemString(anRow, PARENTID)
	End Function

 Public Function GetItemID(ByVal anRow As Integer) As String

  Return GetItemString(anRow, ITEMID)
 End Function

	Public Function GetFromTable(ByVal anRow As Integer) As String

		Return GetItemString(anRow, FROMTABLE)
	End Function

 Public Function GetLocked(ByVal anRow As Integer) As String

  Return GetItemString(anRow, LOCKED)
 End Function

 Public Function GetWrite(ByVal anRow As Integer) As String

  Return GetItemString(anRow, WRITE)
 End Function

 Public Function GetRead(ByVal anRow As Integer) As String

  Return GetItemString(anRow, READ)
 End Function

 Public Function GetHelpID(ByVal anRow As Integer) As String

  Return GetItemString(anRow, HELPID)
 End Function


End Class
