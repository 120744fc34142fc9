Imports System.Collections

''' <summary>
''' Abstract keyed message container. Subclasses supply the storage through the MustOverride
''' members, and this class adds merging plus typed readers that fall back to a default value on a
''' type mismatch. It is Serializable so it can cross remoting as a value.
''' </summary>
<Serializable()> Public MustInherit Class CMessageStream

#Region "Uncontrolled Array Access"
    ''' <summary>
    ''' Raw lookup used by the typed readers below. It is Protected, so outside code reads values
    ''' through those readers.
    ''' </summary>
    Protected Default MustOverride ReadOnly Property Item(ByVal astrKey As String) As Object
#End Region ' Uncontrolled Array Access

#Region "Controlled Array Access"
    Public MustOverride Sub Clear()
    Public Overloads MustOverride ReadOnly Property Count() As Integer
    Public Overloads MustOverride Function Add(ByVal astrKey As String, ByVal aValue As Object) As Boolean
    Public Overloads MustOverride Function Contains(ByVal astrKey As String) As Boolean
    Public Overloads MustOverride Function GetKey(ByVal anIndex As Integer) As String
    Public Overloads MustOverride Function GetValue(ByVal anIndex As Integer) As Object
    Public Overloads MustOverride Function GetValue(ByVal astrKey As String) As Object
    Public Overloads MustOverride Function SetValue(ByVal astrKey As String, ByVal aValue As Object) As Boolean
#End Region ' Controlled Array Access

    ''' <summary>
    ''' Merges another stream in index order 0..Count-1. Existing keys are overwritten with SetValue
    ''' and new keys are appended with Add. The result counts the calls that reported success, e.g.
    ''' 3 entries where one SetValue fails gives 2.
    ''' </summary>
    Public Overloads Function Add(ByVal aMessageStream As CMessageStream) As Integer
        Dim nCount As Integer = 0
        Dim strKey As String
        Dim aValue As Object
        For nIdx As Integer = 0 To aMessageStream.Count - 1
            strKey = aMessageStream.GetKey(nIdx)
            aValue = aMessageStream.GetValue(nIdx)
            If Me.Contains(strKey) Then
                If SetValue(strKey, aValue) Then nCount += 1
            Else
                If Add(strKey, aValue) Then nCount += 1
            End If
        Next
        Return nCount
    End Function
    ''' <summary>
    ''' Same merge for a dictionary. DirectCast makes any non-String key throw InvalidCastException.
    ''' </summary>
    Public Overloads Function Add(ByVal aCollection As IDictionary) As Integer
        Dim nCount As Integer = 0
        Dim aDictionaryEntry As DictionaryEntry
        Dim strKey As String
        Dim aValue As Object
        Dim aDictionaryEnumerator As IDictionaryEnumerator = aCollection.GetEnumerator
        While aDictionaryEnumerator.MoveNext
            aDictionaryEntry = CType(aDictionaryEnumerator.Current, DictionaryEntry)
            strKey = DirectCast(aDictionaryEntry.Key, String)
            aValue = aDictionaryEntry.Value
            If Me.Contains(strKey) Then
                If SetValue(strKey, aValue) Then nCount += 1
            Else
                If Me.Add(strKey, aValue) Then nCount += 1
            End If
        End While
        Return nCount
    End Function
    Public ReadOnly Property Items(ByVal astrKey As String) As Object()
        Get
            ' CType throws InvalidCastException if the stored value is not an Object array. A
            ' stored Nothing comes back as Nothing.
            Dim arrObjects() As Object = CType(Me.Item(astrKey), Object())

            Return arrObjects
        End Get
    End Property
    Public ReadOnly Property StringArrayItem(ByVal astrKey As String) As String()
        Get
            Dim aObject As Object = Me.Item(astrKey)
            ' Any value that is not a String array, Nothing included, yields an empty array rather
            ' than Nothing.
            If Not (TypeOf aObject Is String()) Then
                Return New String() {}
            Else
                Return DirectCast(aObject, String())
            End If
        End Get
    End Property
    Public ReadOnly Property StringItem(ByVal astrKey As String) As String
        Get
            Dim aObject As Object = Me.Item(astrKey)
            If Not (TypeOf aObject Is String) Then
                Return String.Empty
            Else
                Return DirectCast(aObject, String)
            End If
        End Get
    End Property
    Public ReadOnly Property IntItem(ByVal astrKey As String) As Int32
        Get
            Dim aObject As Object = Me.Item(astrKey)
            ' A boxed Int16 or Int64 fails this test and also yields 0, so a result of 0 cannot
            ' tell a missing or mistyped entry from a stored 0.
            If Not (TypeOf aObject Is Int32) Then
                Return 0
            Else
                Return DirectCast(aObject, Int32)
            End If
        End Get
    End Property
    Public ReadOnly Property DoubleItem(ByVal astrKey As String) As Double
        Get
            Dim aObject As Object = Me.Item(astrKey)
            ' NaN marks a miss. Test for it with Double.IsNaN, because NaN never compares equal to
            ' itself.
            If Not (TypeOf aObject Is Double) Then
                Return Double.NaN
            Else
                Return DirectCast(aObject, Double)
            End If
        End Get
    End Property
    Public ReadOnly Property BoolItem(ByVal astrKey As String) As Boolean
        Get
            Dim aObject As Object = Me.Item(astrKey)
            ' A missing or non-Boolean value reads as False, the same as a stored False.
            If Not (TypeOf aObject Is Boolean) Then
                Return False
            Else
                Return DirectCast(aObject, Boolean)
            End If
        End Get
    End Property

    Public MustOverride Function GetEnumerator() As IEnumerator
End Class
