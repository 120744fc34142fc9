' Base for tables whose physical name depends on the current version row. OpenTypeOf asks the
' database's version table which table holds a main type, then opens that table. Main types listed
' as optional are opened through TryOpen instead of Open. Any failure returns False, and
' exceptions are logged.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.Core
Imports IXRIRIO

Public Class CZenvitecVerDependTable : Inherits CZenvitecTable

  Public Const VISIBLE As String = "VISIBLE"
  Public Const COMMENT As String = "Comment"

  ''' <summary>
  ''' Main types opened through TryOpen; currently only "_SEMANTIC".
  ''' </summary>
  Private Shared m_gOptional As String() = {"_SEMANTIC"}

  Public Sub New()
    MyBase.New()
  End Sub
  Protected Sub New(ByVal aTable As TurboDataSet.CTurboDataTable)
    MyBase.new(aTable)
  End Sub

  Protected Function OpenTypeOf(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableType As String) As Boolean

    Try
      Dim cVersionTable As CZenvitecVersionTable = aDatabase.GetThisVersionTable
      Dim strTableName As String

      ' Without a version table no name can be resolved, so the open fails.
      If cVersionTable Is Nothing Then
        Return False
      End If

      ' Falls back to the type name itself when the version row has no mapping, so only an empty
      ' type yields an empty name here.
      strTableName = cVersionTable.GetTableNameOfMainType(astrTableType)
      If strTableName = String.Empty Then
        Return False
      End If

      If Array.IndexOf(m_gOptional, astrTableType) <> -1 Then
        Return MyBase.TryOpen(aDatabase, strTableName)
      End If

      Return MyBase.Open(aDatabase, strTableName)

    Catch exp As Exception
      ' The exception is logged and the method falls through to return False.
      TraceErrorExceptionCC(m_EventLog, exp)
    End Try

    Return False
  End Function

  Protected Function OpenTypeOf(ByVal aModelDatabase As CModelDatabase, ByVal astrTableType As String) As Boolean

    ' Databases that do not cast to CZenvitecDatabase are rejected with False.
    Dim cDatabase As CZenvitecDatabase = CZenvitecTable.TryCastDatabase(aModelDatabase)

    If cDatabase Is Nothing Then
      Return False
    End If

    Return OpenTypeOf(cDatabase, astrTableType)
  End Function

  ''' <summary>
  ''' Reads the VISIBLE column of a row as a string.
  ''' </summary>
  Public Function GetVisible(ByVal anRow As Integer) As String

    Return GetItemString(anRow, VISIBLE)
  End Function

  Public Function GetComment(ByVal anRow As Integer) As String

    Return GetItemString(anRow, COMMENT)
  End Function

End Class
