''' <summary>
''' Opens the version-dependent table of the FUNCTION type from either a CZenvitecDatabase or a
''' CModelDatabase. Once open, it reads the Filename and Structure column strings of a given row by
''' column name.
''' </summary>
Public Class CZenvitecFunctionTable
    Inherits CZenvitecVerDependTable

    Public Const FILENAME As String = "Filename"
    Public Const [STRUCTURE] As String = "Structure"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.OpenTypeOf(aDatabase, CZenvitecFunctionTable.FUNCTION)
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return MyBase.OpenTypeOf(aModelDatabase, CZenvitecFunctionTable.FUNCTION)
    End Function

    Public Function GetFileName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, FILENAME)
    End Function

    Public Function GetStructure(ByVal anRow As Integer) As String
        Return GetItemString(anRow, [STRUCTURE])
    End Function


End Class
