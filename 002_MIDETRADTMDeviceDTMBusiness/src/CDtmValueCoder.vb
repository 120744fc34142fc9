Imports System.Globalization
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' The bytes of a command parameter as every bus codes them: integers and floating point numbers
''' most significant byte first (INTEL types least significant first), raw data as hex text. The
''' bus's coder codes its text and date types itself and hands the others on here.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CDtmValueCoder

    Private Sub New()
    End Sub

    Private Shared Function IsLittleEndian(ByVal aDataType As CCommandDataType) As Boolean
        Return aDataType.ByteOrder = CCommandDataType.eByteOrder.boIntel OrElse aDataType.ByteOrder = CCommandDataType.eByteOrder.boIntelMSB0
    End Function

    ''' <summary>IEEE bytes between the machine's order and the parameter's.</summary>
    Private Shared Function Order(ByVal aDataType As CCommandDataType, ByVal aBytes() As Byte) As Byte()
        If IsLittleEndian(aDataType) <> BitConverter.IsLittleEndian Then Array.Reverse(aBytes)
        Return aBytes
    End Function

    ''' <summary>A number's or raw data's value as the bytes the device expects.</summary>
    Public Shared Function Encode(ByVal aDataType As CCommandDataType, ByVal aValue As Object) As Byte()
        Dim nSize As Integer = aDataType.SizeOf
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.FLOAT
                Return Order(aDataType, BitConverter.GetBytes(Convert.ToSingle(aValue, CultureInfo.InvariantCulture)))
            Case CCommandDataType.eDataType.DOUBLE
                Return Order(aDataType, BitConverter.GetBytes(Convert.ToDouble(aValue, CultureInfo.InvariantCulture)))
            Case CCommandDataType.eDataType.RAW
                Dim Raw() As Byte = MIDETRA.DTM.FDT.Runtime.CRTConvStr.HexStrToByteArray(Convert.ToString(aValue, CultureInfo.InvariantCulture), False)
                If nSize <= 0 Then Return Raw
                Dim Bytes(nSize - 1) As Byte
                Array.Copy(Raw, Bytes, Math.Min(Raw.Length, nSize))
                Return Bytes
            Case Else
                ' Integers (and bit-coded values) of SizeOf bytes. Negative values keep their
                ' two's complement.
                Dim Value As Long = Convert.ToInt64(aValue, CultureInfo.InvariantCulture)
                Dim Bytes(nSize - 1) As Byte
                For i As Integer = 0 To nSize - 1
                    Bytes(nSize - 1 - i) = CByte((Value >> (8 * i)) And &HFF)
                Next
                If IsLittleEndian(aDataType) Then Array.Reverse(Bytes)
                Return Bytes
        End Select
    End Function

    ''' <summary>A number's or raw data's value (raw data as hex text) from the parameter's bytes.</summary>
    Public Shared Function Decode(ByVal aDataType As CCommandDataType, ByVal aBytes() As Byte) As Object
        Select Case aDataType.DeviceType
            Case CCommandDataType.eDataType.FLOAT
                Return BitConverter.ToSingle(Order(aDataType, aBytes), 0)
            Case CCommandDataType.eDataType.DOUBLE
                Return BitConverter.ToDouble(Order(aDataType, aBytes), 0)
            Case CCommandDataType.eDataType.RAW
                Return MIDETRA.DTM.FDT.Runtime.CRTConvStr.ByteArrayToHexStr(aBytes)
            Case Else
                If IsLittleEndian(aDataType) Then Array.Reverse(aBytes)
                Dim nSize As Integer = aBytes.Length
                Dim Value As Long = 0
                For i As Integer = 0 To nSize - 1
                    Value = (Value << 8) Or aBytes(i)
                Next
                Select Case aDataType.DeviceType
                    Case CCommandDataType.eDataType.INT1, CCommandDataType.eDataType.INT2, CCommandDataType.eDataType.INT3, CCommandDataType.eDataType.INT4
                        If nSize > 0 AndAlso nSize < 8 AndAlso (Value And (1L << (nSize * 8 - 1))) <> 0 Then Value -= 1L << (nSize * 8)
                End Select
                Return Value
        End Select
    End Function

End Class
