' Maps a user, by name or numeric id, to an integer level through a level table, then tests that
' level against an access bitmask. Create must open the table before any lookup. Parse hands the
' same table to a dependency parser. Every failed lookup falls back to OBSERVERLEVEL: a user that
' is not found, a level that does not parse, or any exception.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.EventLog

Public Class CUserLevelTable

	''' <summary>
	''' Fallback level returned whenever a lookup fails.
	''' </summary>
	Public Const OBSERVERLEVEL As Integer = 0

	Private m_LevelTable As CZenvitecLevelTable

	Public Sub New()
		MyBase.New()

		m_LevelTable = Nothing
	End Sub

	''' <summary>
	''' For example, a level string "3" gives 3. An empty result gives 0 and a trace entry. A
	''' non-numeric string makes Integer.Parse throw, which is caught, traced and turned into 0.
	''' </summary>
	Public Function GetLevelID(ByVal astrUser As String) As Integer

		Dim strLevelID As String = String.Empty
		Dim exp As Exception

		Try
			strLevelID = m_LevelTable.GetLevelOfName(astrUser)
			If strLevelID = String.Empty Then
				TraceError("User {0} not found in the level table", astrUser)
				Return OBSERVERLEVEL
			End If

			Return Integer.Parse(strLevelID)

		Catch exp

			TraceError("Invalid user level {0} of user {1}", strLevelID, astrUser)

		End Try

		Return OBSERVERLEVEL
	End Function

	''' <summary>
	''' Same fallback rules as the name overload, keyed by numeric user id.
	''' </summary>
	Public Function GetLevelID(ByVal aUserId As Integer) As Integer

		Dim strLevelID As String = String.Empty
		Dim exp As Exception

		Try
			strLevelID = m_LevelTable.GetLevelOfUserId(aUserId)
			If strLevelID = String.Empty Then
				TraceError("User id {0} not found in level table", aUserId)
				Return OBSERVERLEVEL
			End If

			Return Integer.Parse(strLevelID)

		Catch exp

			TraceError("Invalid user level {0} of user id {1}", strLevelID, aUserId)

		End Try

		Return OBSERVERLEVEL
	End Function

	''' <summary>
	''' The user's level is used as a bit index into the parsed mask. For example, level 2 is
	''' granted when bit 2 is set. An unknown user is checked at level 0.
	''' </summary>
	Public Function IsGranted(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean

		Dim nUserLevel As Integer = GetLevelID(astrUser)
		Dim cMask As Core.CBitmask = Core.CBitmask.Parse(astrAccessMask)

		Return cMask.IsSet(nUserLevel)
	End Function

	Public Function IsDenied(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean

		Return Not IsGranted(astrUser, astrAccessMask)
	End Function

	''' <summary>
	''' Same as the name overload, keyed by numeric user id.
	''' </summary>
	Public Function IsGranted(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean

		Dim nUserLevel As Integer = GetLevelID(aUserId)
		Dim cMask As Core.CBitmask = Core.CBitmask.Parse(astrAccessMask)

		Return cMask.IsSet(nUserLevel)
	End Function

	Public Function IsDenied(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean

		Return Not IsGranted(aUserId, astrAccessMask)
	End Function

	''' <summary>
	''' Replaces any existing table and reports whether it opened.
	''' </summary>
	Public Function Create(ByVal aDatabase As CModelDatabase) As Boolean

		m_LevelTable = New CZenvitecLevelTable()
		Return m_LevelTable.Open(aDatabase)
	End Function

	''' <summary>
	''' True when ParseTable returns a result, False when it returns Nothing.
	''' </summary>
	Public Function Parse(ByVal aParser As CZenvitecDependParser) As Boolean

		Return Not aParser.ParseTable(m_LevelTable, "Name", False) Is Nothing
	End Function

End Class
