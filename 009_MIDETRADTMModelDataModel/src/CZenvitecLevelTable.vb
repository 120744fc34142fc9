' Opens the version-dependent LEVEL table and maps a row's NAME or FDTLevelID value to its
' LevelID. Each lookup starts from an empty string and ignores GetRefString's Boolean result.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.VirtDatabase

Public Class CZenvitecLevelTable
    Inherits CZenvitecVerDependTable

    Public Const LEVELID As String = "LevelID"
    Public Const FDTUSERID As String = "FDTLevelID"

    Public Sub New()
    End Sub

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return MyBase.OpenTypeOf(aModelDatabase, CZenvitecLevelTable.LEVEL)
    End Function

    Public Function GetLevelID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, LEVELID)
    End Function

    Public Function GetLevelOfName(ByVal astrName As String) As String
        Dim strLevelId As String = String.Empty
        GetRefString(NAME, LEVELID, astrName, strLevelId)
        Return strLevelId
    End Function

    Public Function GetLevelOfUserId(ByVal aUserId As Integer) As String
        Dim strLevelId As String = String.Empty
        ' The integer user id is matched as its ToString text, e.g. 3 is compared as "3".
        GetRefString(FDTUSERID, LEVELID, aUserId.ToString, strLevelId)
        Return strLevelId
    End Function

End Class
