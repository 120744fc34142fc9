' Opens the main tree table, or builds it if none exists. The table links the main directory and
' every main-parameter row under one root. When building, Create defines the columns and adds a
' root row pointing at the first main-directory row. It then adds one child row per main-parameter
' row and registers the new table with the database.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.Core
Imports MIDETRA.DTM.PrivateFunctions


Public Class CMainTreeTable
	Inherits CZenvitecTreeTable
	Public Const MAINTREE As String = "_MAINTREE"

	Public Sub New()
		MyBase.new()
	End Sub

	Private Shared m_gTableCols() As String = New String() {"ID", "SortID", "Parent ID", "Item ID", "From Table"}
	Public Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
		Return (MyBase.TryOpen(aDatabase, MAINTREE))
	End Function
	Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, _
																		ByVal aMainDirTable As CMainDirectoryTable, _
																		ByVal aMainParamTable As CMainParameterTable) As CMainTreeTable
		If aMainDirTable Is Nothing Then
			Return Nothing
		End If

		If aMainParamTable Is Nothing Then
			Return Nothing
		End If

		Dim loctTable As New CMainTreeTable
		' An existing tree table is reused unchanged, and the directory and parameter tables are
		' not read.
		If loctTable.TryOpen(aDatabase, MAINTREE) Then
			Return (loctTable)
		End If

		' The general tree table is opened only to draw a unique ID for the root row.
		Dim loctTrvTreeTable As New CZenvitecTreeTable()
		If loctTrvTreeTable.Open(aDatabase) = False Then
			Return (Nothing)
		End If

		If loctTable.[New](MAINTREE, m_gTableCols) = False Then
			Return (Nothing)
		End If

		' Create first the entry to the maindirectory
		' the ID will be the zenvitec unique persistent ID
		Dim strID As String = CZenvitecTable.GetUniqueID(loctTrvTreeTable)
		' Children take consecutive IDs after the root: with a unique ID of 100 the root is 100
		' and parameter rows get 101, 102 and so on. A non-numeric ID makes Integer.Parse throw
		' out of Create.
		Dim nID As Integer = Integer.Parse(strID) + 1


		Dim arrstrRow As String() = {strID, String.Empty, String.Empty, aMainDirTable.GetID(0), "_MAINDIRECTORY"}
		' Each row is given its own clone, because arrstrRow keeps being changed for the following
		' rows.
		loctTable.AddRow(CType(arrstrRow.Clone, String()))

		' And now the maintree to all items from the main parameter
		arrstrRow(2) = strID
		arrstrRow(4) = "_MAINPARAMETER"
		Dim nDeviceType As Integer
		For nDeviceType = 0 To aMainParamTable.RowCount - 1
			' Augment the ID, because it's a key column
			arrstrRow(0) = (nID + nDeviceType).ToString
			arrstrRow(3) = aMainParamTable.GetID(nDeviceType)
			loctTable.AddRow(CType(arrstrRow.Clone, String()))
		Next nDeviceType

		aDatabase.AddTable(loctTable)

		Return (loctTable)
	End Function
End Class
