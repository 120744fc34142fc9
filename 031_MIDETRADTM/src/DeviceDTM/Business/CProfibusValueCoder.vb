Imports System.Globalization
Imports System.Text
Imports MIDETRA.DTM.Model.CommunicationModel


Namespace DeviceDTM.Business
''' <summary>
''' The bytes of a Profibus command parameter: numbers most significant byte first (Profibus
''' order; INTEL types least significant first), text as ASCII (visible string), a
''' PROFIBUS_DATE as the 7-byte Profibus date (milliseconds, minutes, hours, weekday and day,
''' month, year; its text "dd.MM.yyyy HH:mm:ss"), raw data as hex text.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CProfibusValueCoder

    Private Const DATE_FORMAT As String = "dd.MM.yyyy HH:mm:ss"

    Private Sub New()
    End Sub

    ''' <summary>The parameter's value as the bytes the device expects.</summary>
    Public Shared Function Encode(ByVal aDataType As CCommandDataType, ByVal aValue As Object) As Byte()
        Dim nSize As Integer = aDataType.SizeOf
        If aValue Is Nothing Then Throw New ArgumentNullException("aValue")
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.STRING
                Dim Chars() As Byte = Encoding.ASCII.GetBytes(Convert.ToString(aValue, CultureInfo.InvariantCulture))
                If nSize < 0 Then Return Chars
                Dim Bytes(nSize - 1) As Byte
                Dim Pad As Byte = If(aDataType.StringAttr = CCommandDataType.eStringAttr.saPackedZero OrElse aDataType.StringAttr = CCommandDataType.eStringAttr.saCString, CByte(0), CByte(32))
                For i As Integer = 0 To nSize - 1
                    Bytes(i) = If(i < Chars.Length, Chars(i), Pad)
                Next
                Return Bytes
            Case CCommandDataType.eDataType.DATE
                Dim DateValue As Date
                If TypeOf aValue Is Date Then
                    DateValue = CDate(aValue)
                Else
                    DateValue = Date.ParseExact(Convert.ToString(aValue, CultureInfo.InvariantCulture).Trim(), DATE_FORMAT, CultureInfo.InvariantCulture)
                End If
                Dim nMs As Integer = DateValue.Second * 1000 + DateValue.Millisecond
                Dim nWeekDay As Integer = If(DateValue.DayOfWeek = DayOfWeek.Sunday, 7, CInt(DateValue.DayOfWeek))
                Return New Byte() {CByte(nMs >> 8), CByte(nMs And &HFF), CByte(DateValue.Minute), CByte(DateValue.Hour), _
                                   CByte((nWeekDay << 5) Or DateValue.Day), CByte(DateValue.Month), CByte(DateValue.Year Mod 100)}
            Case Else
                Return CDtmValueCoder.Encode(aDataType, aValue)
        End Select
    End Function

    ''' <summary>
    ''' Reads the parameter's value from its bytes at anOffset (a type without size takes the rest).
    ''' </summary>
    Public Shared Function Decode(ByVal aDataType As CCommandDataType, ByVal aBytes() As Byte, ByVal anOffset As Integer) As Object
        Dim nSize As Integer = aDataType.SizeOf
        If nSize < 0 Then nSize = aBytes.Length - anOffset
        Dim Bytes(nSize - 1) As Byte
        Array.Copy(aBytes, anOffset, Bytes, 0, nSize)
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.STRING
                Return Encoding.ASCII.GetString(Bytes).TrimEnd(" "c, Chr(0))
            Case CCommandDataType.eDataType.DATE
                Dim nMs As Integer = (CInt(Bytes(0)) << 8) Or Bytes(1)
                Dim nYear As Integer = Bytes(6) And &H7F
                nYear += If(nYear < 52, 2000, 1900)
                Dim DateValue As New Date(nYear, Math.Max(Bytes(5) And &H3F, 1), Math.Max(Bytes(4) And &H1F, 1), Bytes(3) And &H1F, Bytes(2) And &H3F, Math.Min(nMs \ 1000, 59))
                Return DateValue.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
            Case Else
                Return CDtmValueCoder.Decode(aDataType, Bytes)
        End Select
    End Function

End Class
End Namespace
