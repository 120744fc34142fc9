Imports System.Globalization
Imports System.Text
Imports MIDETRA.DTM.Model.CommunicationModel


Namespace DeviceDTM.Business
''' <summary>
''' The bytes of a HART command parameter: integers and floating point numbers most significant
''' byte first (HART's order; INTEL types least significant first), text as ASCII or HART packed
''' ASCII (four 6-bit characters in three bytes), a HART date as day, month, year - 1900 (the
''' value's text "dd.MM.yyyy"), raw data as hex text.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CHartValueCoder

    Private Const DATE_FORMAT As String = "dd.MM.yyyy"

    Private Sub New()
    End Sub

    ''' <summary>The parameter's value as the bytes the device expects; SizeOf bytes long.</summary>
    Public Shared Function Encode(ByVal aDataType As CCommandDataType, ByVal aValue As Object) As Byte()
        Dim nSize As Integer = aDataType.SizeOf
        If aValue Is Nothing Then Throw New ArgumentNullException("aValue")
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.STRING
                Dim Text As String = Convert.ToString(aValue, CultureInfo.InvariantCulture)
                If aDataType.Encoding = CCommandDataType.eStringEncoding.sePACKEDASCII Then
                    Return PackAscii(Text, nSize)
                End If
                Dim Bytes(nSize - 1) As Byte
                Dim Pad As Byte = If(aDataType.StringAttr = CCommandDataType.eStringAttr.saPackedZero OrElse aDataType.StringAttr = CCommandDataType.eStringAttr.saCString, CByte(0), CByte(32))
                Dim Chars() As Byte = Encoding.ASCII.GetBytes(Text)
                For i As Integer = 0 To nSize - 1
                    Bytes(i) = If(i < Chars.Length, Chars(i), Pad)
                Next
                Return Bytes
            Case CCommandDataType.eDataType.DATE
                Dim DateValue As Date
                If TypeOf aValue Is Date Then
                    DateValue = CDate(aValue)
                ElseIf Convert.ToString(aValue, CultureInfo.InvariantCulture).Trim() = String.Empty Then
                    Return New Byte(2) {}       ' no date set: day, month and year 0
                Else
                    DateValue = Date.ParseExact(Convert.ToString(aValue, CultureInfo.InvariantCulture).Trim(), DATE_FORMAT, CultureInfo.InvariantCulture)
                End If
                Return New Byte() {CByte(DateValue.Day), CByte(DateValue.Month), CByte(DateValue.Year - 1900)}
            Case Else
                Return CDtmValueCoder.Encode(aDataType, aValue)
        End Select
    End Function

    ''' <summary>
    ''' Reads the parameter's value from SizeOf bytes at anOffset, in the parameter's mirror type
    ''' (text for strings, dates and raw data).
    ''' </summary>
    Public Shared Function Decode(ByVal aDataType As CCommandDataType, ByVal aBytes() As Byte, ByVal anOffset As Integer) As Object
        Dim nSize As Integer = aDataType.SizeOf
        If nSize < 0 Then nSize = aBytes.Length - anOffset
        Dim Bytes(nSize - 1) As Byte
        Array.Copy(aBytes, anOffset, Bytes, 0, nSize)
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.STRING
                If aDataType.Encoding = CCommandDataType.eStringEncoding.sePACKEDASCII Then
                    Return UnpackAscii(Bytes).TrimEnd(" "c)
                End If
                Return Encoding.ASCII.GetString(Bytes).TrimEnd(" "c, Chr(0))
            Case CCommandDataType.eDataType.DATE
                Return New Date(1900 + Bytes(2), Math.Max(CInt(Bytes(1)), 1), Math.Max(CInt(Bytes(0)), 1)).ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
            Case Else
                Return CDtmValueCoder.Decode(aDataType, Bytes)
        End Select
    End Function

    Private Shared Function PackAscii(ByVal aText As String, ByVal anSize As Integer) As Byte()
        Dim Bytes(anSize - 1) As Byte
        Dim nChars As Integer = anSize * 4 \ 3
        Dim Text As String = aText.ToUpperInvariant()
        For i As Integer = 0 To nChars - 1
            Dim Code As Integer = AscW(If(i < Text.Length, Text(i), " "c)) And &H3F
            Dim nBit As Integer = i * 6
            For b As Integer = 5 To 0 Step -1
                If (Code And (1 << b)) <> 0 Then Bytes(nBit \ 8) = Bytes(nBit \ 8) Or CByte(&H80 >> (nBit Mod 8))
                nBit += 1
            Next
        Next
        Return Bytes
    End Function

    Private Shared Function UnpackAscii(ByVal aBytes() As Byte) As String
        Dim nChars As Integer = aBytes.Length * 4 \ 3
        Dim Text As New StringBuilder(nChars)
        For i As Integer = 0 To nChars - 1
            Dim Code As Integer = 0
            Dim nBit As Integer = i * 6
            For b As Integer = 0 To 5
                Code <<= 1
                If (aBytes(nBit \ 8) And (&H80 >> (nBit Mod 8))) <> 0 Then Code = Code Or 1
                nBit += 1
            Next
            Text.Append(ChrW(If(Code < 32, Code + 64, Code)))
        Next
        Return Text.ToString()
    End Function

End Class
End Namespace
