Option Strict On
Option Explicit On

''' <summary>
''' The values of an enum, each once. The interface enums give several names to one value (the
''' names the different callers write); [Enum].GetValues lists such a value once per name, while
''' the loops over the values here build one table entry or one panel state per value.
''' </summary>
Public Module CEnumValues

    ''' <summary>
    ''' The distinct values of aEnumType in ascending order, typed as that enum.
    ''' </summary>
    Public Function GetValues(ByVal aEnumType As Type) As Array
        Dim allValues As Array = [Enum].GetValues(aEnumType)
        Dim distinctValues As New System.Collections.ArrayList
        For Each value As Object In allValues
            If Not distinctValues.Contains(value) Then
                distinctValues.Add(value)
            End If
        Next
        Return distinctValues.ToArray(aEnumType)
    End Function

End Module
