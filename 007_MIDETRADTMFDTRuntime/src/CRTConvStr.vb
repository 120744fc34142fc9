Imports System.Globalization
Imports System.Text

''' <summary>
''' String conversions of the runtime: Nothing and empty text, bytes and hex text.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CRTConvStr

    Private Sub New()
    End Sub

    ''' <summary>Nothing becomes "", any other text stays.</summary>
    Public Shared Function NothingToEmptyString(ByVal aValue As String) As String
        If aValue Is Nothing Then Return String.Empty
        Return aValue
    End Function

    ''' <summary>"" becomes Nothing, any other text stays.</summary>
    Public Shared Function EmptyStringToNothing(ByVal aValue As String) As String
        If aValue Is Nothing OrElse aValue.Length = 0 Then Return Nothing
        Return aValue
    End Function

    ''' <summary>Upper-case hex text, two digits a byte, no separators. Nothing gives "".</summary>
    Public Shared Function ByteArrayToHexStr(ByVal aBytes() As Byte) As String
        If aBytes Is Nothing Then Return String.Empty
        Dim Result As New StringBuilder(aBytes.Length * 2)
        For Each B As Byte In aBytes
            Result.Append(B.ToString("X2", CultureInfo.InvariantCulture))
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Reads hex text; white space between the digit pairs is skipped. Nothing or "" gives an
    ''' empty array. aReverseOrder returns the bytes last first. Text that is not hex raises
    ''' FormatException.
    ''' </summary>
    Public Shared Function HexStrToByteArray(ByVal aHexStr As String, ByVal aReverseOrder As Boolean) As Byte()
        If aHexStr Is Nothing Then Return New Byte() {}
        Dim Digits As New StringBuilder(aHexStr.Length)
        For Each C As Char In aHexStr
            If Not Char.IsWhiteSpace(C) Then Digits.Append(C)
        Next
        If Digits.Length Mod 2 <> 0 Then Digits.Insert(0, "0"c)
        Dim Bytes(Digits.Length \ 2 - 1) As Byte
        For i As Integer = 0 To Bytes.Length - 1
            Bytes(i) = Byte.Parse(Digits.ToString(i * 2, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
        Next
        If aReverseOrder Then Array.Reverse(Bytes)
        Return Bytes
    End Function

    ''' <summary>The integer as eight upper-case hex digits, e.g. 1031 gives "00000407".</summary>
    Public Shared Function GetIntegerHexStr(ByVal aValue As Integer) As String
        Return aValue.ToString("X8", CultureInfo.InvariantCulture)
    End Function

End Class
