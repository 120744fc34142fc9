' Decides whether a user may access an argument, using an access-control string read through a
' process dependency. With no dependency, access is granted. A dependency whose value renders as
' an empty string gives the flag passed at construction. Any other string is checked in one of two
' ways: as a bitmask against a numeric user level, or through a user-level table by user name. The
' IsDenied forms negate the matching IsGranted.
Option Strict On
Option Explicit On


Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

Public Class CAccessProperty

	''' <summary>
	''' Read again on every IsGranted call; Nothing switches access control off entirely.
	''' </summary>
	Private m_Depend As CProcessDepend = Nothing

	''' <summary>
	''' Result returned when a dependency exists but its value is an empty string.
	''' </summary>
	Private m_bEmptyGranted As Boolean = False

	Public Sub New()
		MyBase.new()
	End Sub
	Public Sub New(ByVal aDepend As CProcessDepend, ByVal abEmptyGranted As Boolean)
		MyBase.new()

		m_Depend = aDepend
		m_bEmptyGranted = abEmptyGranted
	End Sub

	''' <summary>
	''' Wraps a fixed access-class string in a CConstDepend, so the same empty and bitmask rules
	''' apply to a constant.
	''' </summary>
	Public Sub New(ByVal astrAccessClass As String, ByVal abEmptyGranted As Boolean)
		MyBase.new()
		m_Depend = New CConstDepend(astrAccessClass)
		m_bEmptyGranted = abEmptyGranted
	End Sub
	Protected Sub New(ByVal aProperty As CAccessProperty, ByVal aProvider As ICloneProvider)
		MyBase.new()
		' Copy constructor for cloning: the dependency is cloned through the provider, while the
		' empty-granted flag is copied as is.
		m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aProperty.m_Depend)
		m_bEmptyGranted = aProperty.m_bEmptyGranted
	End Sub

	Protected ReadOnly Property IsAccessControled() As Boolean
		Get
			Return (m_Depend Is Nothing = False)
		End Get
	End Property
	''' <summary>
	''' A Nothing property means the argument has no access control, so access is granted.
	''' </summary>
	Public Shared Function IsGranted(ByVal aProperty As CAccessProperty, ByVal anUserLevel As Integer) As Boolean
		If aProperty Is Nothing Then
			Return (True)
		End If

		Return (aProperty.IsGranted(anUserLevel))
	End Function
	Public Function IsGranted(ByVal astrUser As String, ByVal userLevelTable As CUserLevelTable) As Boolean
		If m_Depend Is Nothing Then
			' This argument is granted for access
			Return (True)
		Else
			Dim strAccessControl As String = m_Depend.Value.ToString()

			If strAccessControl = String.Empty Then
				Return (m_bEmptyGranted)
			Else
				Return (Not userLevelTable.IsDenied(astrUser, strAccessControl))
			End If
		End If
	End Function

	Public Function IsGranted(ByVal nUserLevel As Integer) As Boolean
		' Is the argument protected by access control (key) ?
		If m_Depend Is Nothing Then
			' This argument is granted for access
			Return (True)
		Else
			Dim alocBitmask As CBitmask
			Dim strAccessControl As String = m_Depend.Value.ToString()
			' Is the argument access control defined ?
			If strAccessControl = String.Empty Then
				Return (m_bEmptyGranted)
			Else
				' The control string is parsed as a bitmask, and the user level is tested as a bit
				' in it.
				alocBitmask = CBitmask.Parse(strAccessControl)
				Return (alocBitmask.IsSet(nUserLevel))
			End If
		End If
	End Function

	Public Function IsDenied(ByVal astrUser As String, ByVal userLevelTable As CUserLevelTable) As Boolean
		Return (Not (IsGranted(astrUser, userLevelTable)))
	End Function

	Public Function IsDenied(ByVal nUserLevel As Integer) As Boolean
		Return (Not (IsGranted(nUserLevel)))
	End Function
End Class
