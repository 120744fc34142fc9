' Resolves a parameter's server key from the column named by the protocol in a parameter table.
' The entry may mix one literal key with references to other parameters. References are followed
' recursively through GetServerKey, GetProtectServerKey and GetRefParams. A shared stack of the
' names being resolved stops reference cycles. The public GetServerKey opens the table if needed,
' starts the recursion at the root parameter and returns the names of the referenced parameters as
' a string array.
#If Not IKSVERSION Then
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
#Else
Imports LANTAVIALibrariesEventLog.LANTAVIA.Libraries.EventLog
Imports LANTAVIALibrariesCore.LANTAVIA.Libraries.Core
Imports LANTAVIALibrariesVirtDatabase.LANTAVIA.Libraries.VirtDatabase
Imports MidetraDtmModelDataModel.MIDETRA.DTM.Model.DataModel
#End If
Namespace DataServer
    Friend Class CSDCParameterTable
        Inherits CZenvitecParameterTable

        Private m_ModelBase As CModelBase
        Private m_strProtocol As String

        Protected Sub New()
            MyBase.New()
            m_ModelBase = Nothing
            m_strProtocol = String.Empty
        End Sub

        Public Sub New(ByVal aModelBase As CModelBase, ByVal astrProtocol As String)
            MyBase.New()
            m_ModelBase = aModelBase
            m_strProtocol = astrProtocol
        End Sub

        ''' <summary>
        ''' Accepts an entry with at most one item that is not a parameter reference, so "K1, ref"
        ''' passes and "K1, K2" fails. Reference items are not limited in number.
        ''' </summary>
        Private Shared Function CheckServerKeys(ByVal astrItem As String) As Boolean
            Dim lstrArray() As String = astrItem.Split(","c)
            Dim lnCount As Integer = 0

            For lnIndex As Integer = 0 To lstrArray.Length - 1
                Dim lstrServerKey As String = lstrArray(lnIndex).Trim

                If Not CZenvitecDependParser.IsParamRef(lstrServerKey) Then
                    lnCount += 1
                End If

                If lnCount > 1 Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Resolves a referenced parameter as a non-root. It returns Nothing if the parameter is
        ''' missing or yields no server key. Otherwise it returns the names gathered during that
        ''' resolution.
        ''' </summary>
        Private Function GetRefParams(ByVal astrParamName As String, _
            ByVal aParamStack As Stack) As ArrayList

            Dim lnPos As Integer = Me.Find("ID", astrParamName, 0)

            If lnPos = -1 Then Return Nothing

            Dim lParamList As New ArrayList
            Dim lstrServerKey As String = GetServerKey(astrParamName, False, lParamList, aParamStack)

            If lstrServerKey = String.Empty Then
                CTraceLog.TraceErrorCC(m_EventLog, "No server key defined for referenced parameter {0}", astrParamName)

                Return Nothing
            Else
                Return lParamList
            End If
        End Function

        Private Function GetProtectServerKey(ByVal astrParamName As String, _
            ByVal abIsRoot As Boolean, _
            ByVal aParamList As ArrayList, _
            ByVal aParamStack As Stack) As String

            Dim lnPos As Integer = Me.Find("ID", astrParamName, 0)

            If lnPos = -1 Then
                Return String.Empty
            End If

            ' Reads the entry from the column named by the protocol, so the same parameter can
            ' have a different key for each protocol.
            Dim lstrItem As String = GetItemString(lnPos, m_strProtocol)

            If lstrItem = String.Empty Then
                Return String.Empty
            End If

            If Not CheckServerKeys(lstrItem) Then
                CTraceLog.TraceErrorCC(m_EventLog, "Invalid server key {0} defined for parameter {1}", lstrItem, astrParamName)

                Return String.Empty
            End If

            Dim lArray() As String = lstrItem.Split(","c)

            ' A single literal key is returned untrimmed. Only non-root parameters record their
            ' own name, so the root never appears in its own list.
            If lArray.Length = 1 AndAlso Not CZenvitecDependParser.IsParamRef(lArray(0)) Then
                If Not abIsRoot Then
                    aParamList.Add(astrParamName)
                End If

                Return lArray(0)
            End If

            Dim lstrServerKey As String = String.Empty

            ' With mixed items, each reference adds its gathered names to the list and the one
            ' literal item becomes the key. An entry made only of references returns an empty key
            ' even though the list has been filled.
            For lnIndex As Integer = 0 To lArray.Length - 1

                Dim lstrValue As String = lArray(lnIndex).Trim

                If CZenvitecDependParser.IsParamRef(lstrValue) Then

                    Dim lstrName As String = CZenvitecDependParser.GetNameFromRef(lstrValue)
                    Dim lList As ArrayList = GetRefParams(lstrName, aParamStack)

                    If lList IsNot Nothing Then aParamList.AddRange(lList)
                Else
                    If Not abIsRoot Then
                        aParamList.Add(astrParamName)
                    End If

                    lstrServerKey = lstrValue
                End If
            Next

            Return lstrServerKey
        End Function

        Private Function GetServerKey(ByVal astrParamName As String, _
            ByVal abIsRoot As Boolean, _
            ByVal aParamList As ArrayList, _
            ByVal aParamStack As Stack) As String

            ' Cycle guard. If A refers to B and B refers back to A, the inner lookup of A returns
            ' an empty key, and GetRefParams logs it as an error.
            If aParamStack.Contains(astrParamName) Then Return String.Empty

            aParamStack.Push(astrParamName)

            Dim lstrServerKey As String = GetProtectServerKey(astrParamName, abIsRoot, aParamList, aParamStack)

            ' Popping after each lookup means two siblings that refer to the same parameter are
            ' not mistaken for a cycle.
            aParamStack.Pop()

            Return lstrServerKey
        End Function

        Public Function GetServerKey(ByVal astrParamTable As String, _
            ByVal astrParamName As String, _
            ByRef aParamList() As String) As String

            ' The main parameter table never has a server key, and aParamList is left unassigned
            ' in this case.
            If astrParamTable = "_MAINPARAMETER" Then
                Return String.Empty
            End If

            ' The table is reopened only when a different table is asked for. If opening fails, an
            ' empty key is returned and aParamList is left unchanged.
            If Me.TableName <> astrParamTable AndAlso Not Open(m_ModelBase.ModelDatabase, astrParamTable) Then
                Return String.Empty
            End If

            Dim lParamList As New ArrayList
            Dim lParamStack As New Stack

            Dim lstrServerKey As String = GetServerKey(astrParamName, True, lParamList, lParamStack)

            ' Converts the gathered names to a typed String array for the ByRef output.
            aParamList = lParamList.ToArray(GetType(String))

            Return lstrServerKey
        End Function

    End Class
End Namespace
