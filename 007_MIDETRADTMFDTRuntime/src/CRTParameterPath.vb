''' <summary>
''' Parameter paths of the FDT parameter documents: names joined by "/".
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CRTParameterPath

    Public Const Separator As Char = "/"c

    Private Sub New()
    End Sub

    ''' <summary>Makes the path start with "/" and returns it.</summary>
    Public Shared Function SupplyLeadingSeparator(ByRef aPath As String) As String
        If aPath Is Nothing Then aPath = String.Empty
        If Not aPath.StartsWith(Separator) Then aPath = Separator & aPath
        Return aPath
    End Function

    ''' <summary>Makes the path end with "/" and returns it.</summary>
    Public Shared Function SupplyTrailingSeparator(ByRef aPath As String) As String
        If aPath Is Nothing Then aPath = String.Empty
        If Not aPath.EndsWith(Separator) Then aPath = aPath & Separator
        Return aPath
    End Function

    ''' <summary>
    ''' Joins two paths with exactly one "/" between them. An empty part gives the other one.
    ''' </summary>
    Public Shared Function CombinePaths(ByVal aFirst As String, ByVal aSecond As String) As String
        If String.IsNullOrEmpty(aFirst) Then Return CRTConvStr.NothingToEmptyString(aSecond)
        If String.IsNullOrEmpty(aSecond) Then Return aFirst
        Return aFirst.TrimEnd(Separator) & Separator & aSecond.TrimStart(Separator)
    End Function

End Class
