Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Named values of a DTM instance as the frame stores them (the DTM's data set). Contents gives
''' the whole bag as bytes and takes them back.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTPropertyBag

    ''' <summary>
    ''' An object that stores itself under an instance name in a property bag.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IRTPropertyBagPersist
        Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aInstanceName As String)
        Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aInstanceName As String)
    End Interface

    Private m_Properties As New Hashtable(StringComparer.Ordinal)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The stored value, or aDefault when the name is not stored.
    ''' </summary>
    Public Function ReadProperty(ByVal aName As String, Optional ByVal aDefault As Object = Nothing) As Object
        If m_Properties.ContainsKey(aName) Then Return m_Properties(aName)
        Return aDefault
    End Function

    ''' <summary>
    ''' Stores the value. A value equal to aDefault is not stored, so reading gives the default.
    ''' Enumeration values are stored as their numbers.
    ''' </summary>
    Public Sub WriteProperty(ByVal aName As String, ByVal aValue As Object, Optional ByVal aDefault As Object = Nothing)
        If aValue IsNot Nothing AndAlso aValue.GetType().IsEnum Then
            aValue = Convert.ChangeType(aValue, [Enum].GetUnderlyingType(aValue.GetType()))
        End If
        If aDefault IsNot Nothing AndAlso aDefault.GetType().IsEnum Then
            aDefault = Convert.ChangeType(aDefault, [Enum].GetUnderlyingType(aDefault.GetType()))
        End If
        If Object.Equals(aValue, aDefault) Then
            m_Properties.Remove(aName)
        Else
            m_Properties(aName) = aValue
        End If
    End Sub

    ''' <summary>
    ''' Reads an array of aType (an IRTPropertyBagPersist) written by WriteArray: entry i is
    ''' stored under the name "aName.i". Nothing when none was written.
    ''' </summary>
    Public Function ReadArray(ByVal aType As Type, ByVal aName As String) As Array
        Dim Count As Object = ReadProperty(aName & ".Count", Nothing)
        If Count Is Nothing Then Return Nothing
        Dim Result As Array = Array.CreateInstance(aType, CInt(Count))
        For i As Integer = 0 To Result.Length - 1
            Dim Item As IRTPropertyBagPersist = CType(Activator.CreateInstance(aType), IRTPropertyBagPersist)
            Item.ReadFromPropBag(Me, aName & "." & CStr(i))
            Result.SetValue(Item, i)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Writes each entry of an array of IRTPropertyBagPersist under "aName.i", and the count. For
    ''' Nothing nothing is written.
    ''' </summary>
    Public Sub WriteArray(ByVal aArray As Array, ByVal aName As String)
        If aArray Is Nothing Then
            m_Properties.Remove(aName & ".Count")
            Return
        End If
        m_Properties(aName & ".Count") = aArray.Length
        For i As Integer = 0 To aArray.Length - 1
            CType(aArray.GetValue(i), IRTPropertyBagPersist).WriteToPropBag(Me, aName & "." & CStr(i))
        Next
    End Sub

    ''' <summary>
    ''' The whole bag serialized; setting it replaces all values. Nothing or no bytes empty the bag.
    ''' </summary>
    Public Property Contents() As Byte()
        Get
            Using Stream As New MemoryStream
                Dim Formatter As New BinaryFormatter
                Formatter.Serialize(Stream, m_Properties)
                Return Stream.ToArray()
            End Using
        End Get
        Set(ByVal value As Byte())
            If value Is Nothing OrElse value.Length = 0 Then
                m_Properties = New Hashtable(StringComparer.Ordinal)
                Return
            End If
            Using Stream As New MemoryStream(value)
                Dim Formatter As New BinaryFormatter
                m_Properties = New Hashtable(CType(Formatter.Deserialize(Stream), Hashtable), StringComparer.Ordinal)
            End Using
        End Set
    End Property

End Class
