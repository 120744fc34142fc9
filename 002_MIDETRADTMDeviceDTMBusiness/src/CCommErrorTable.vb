' Builds a string key from a numeric communication error code by appending a suffix to
' "CommError": codes 100–102 get fixed suffixes, and other codes use their RTCommErrorCode enum
' name with "cec" changed to "Fdt".
Option Explicit On
Option Strict On

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CCommErrorTable

    Public Shared Function GetCommErrorKey(ByVal aCommErr As Integer) As String
        Dim _va As String = "CommError"
        Select Case aCommErr
            Case 101
                _va &= "SpABORTED"
            Case 100
                _va &= "SpCONNECT"
            Case 102
                _va &= "SpOTHER"
            Case Else
                ' A value with no matching enum member formats as its number, which lacks the
                ' "cec" prefix, so the key stays just "CommError".
                Dim _n As String = CType(CType(aCommErr, MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket.RTCommErrorCode), System.Enum).ToString()
                If (_n.StartsWith("cec")) Then
                    _n = "Fdt" & _n.Substring(3)
                    _va &= _n
                End If
        End Select
        Return _va
    End Function

End Class
