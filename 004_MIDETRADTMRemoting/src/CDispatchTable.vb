Imports System
Imports System.Collections

Public Class CDispatchTable
#Region "Item delaration for Dispatch table"
    ''' <summary>
    ''' One dispatch entry: the key it is registered under, the type handed to
    ''' CDispatchFunction.Create, and the update flag passed along with it.
    ''' </summary>
    Public Structure TDispatchItem
        Dim strKey As String
        Dim dispType As Type
        Dim bIsUpdate As Boolean
        Public Sub New(ByVal astrKey As String, ByVal aDispType As Type, ByVal abIsUpdate As Boolean)
            strKey = astrKey
            dispType = aDispType
            bIsUpdate = abIsUpdate
        End Sub
    End Structure
#End Region ' Item delaration for Dispatch table

#Region "Private members"
    ''' <summary>
    ''' Maps each key to its CDispatchFunction. It stays Nothing until Create runs, so GetDispatch
    ''' and GetEnumerator need Create to be called first.
    ''' </summary>
    Private m_pDispatchTable As Hashtable = Nothing
#End Region ' Private members

    ''' <summary>
    ''' Each call replaces the previous table. An entry is skipped silently when its type fails
    ''' IsSupportedType or its Create returns False. A duplicate key makes Hashtable.Add throw. The
    ''' result is True whenever the loop finishes.
    ''' </summary>
    Public Function Create(ByVal aTarget As Object, ByVal aTable As TDispatchItem()) As Boolean
        m_pDispatchTable = New Hashtable
        For Idx As Integer = 0 To aTable.Length - 1
            Dim aDispType As Type = aTable(Idx).dispType
            Dim bIsUpdate As Boolean = aTable(Idx).bIsUpdate
            Dim strKey As String = aTable(Idx).strKey
            If CDispatchFunction.IsSupportedType(aDispType) Then
                Dim aFunction As New CDispatchFunction(strKey)
                If aFunction.Create(aDispType, bIsUpdate, aTarget) Then
                    m_pDispatchTable.Add(strKey, aFunction)
                End If
            End If
        Next
        Return True
    End Function

    Public Function GetDispatch(ByVal astrKey As String) As CDispatchFunction
        ' Hashtable returns Nothing for an unknown key, so the caller gets Nothing rather than an
        ' exception.
        Return CType(m_pDispatchTable.Item(astrKey), CDispatchFunction)
    End Function
    Public Function GetEnumerator() As IEnumerator
        Return m_pDispatchTable.Values.GetEnumerator
    End Function

    Public Sub New()
    End Sub
End Class
