' Answers FDT text lookups by turning a category, a key and an optional attribute into a dotted
' dictionary key under the Fdt prefix, then reading that entry from a translation server.
' GetTextEntry builds the key with BuildDictionaryKey before querying the server. The shared
' GetAbsolutePath helper separately resolves configured paths against the application directory.
#Region "Imports"

Imports System
Imports System.IO
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Model.DataServer

#End Region

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTranslator
    Implements IRTTranslator

    Public Const FDT_CATEGORY As String = "Fdt"

#Region "Private Members"

    Private m_TransServer As CTransServer = Nothing

#End Region

#Region "Public Constructors"

    Public Sub New(ByVal aTransServer As CTransServer)
        m_TransServer = aTransServer
    End Sub

#End Region

#Region "Public Methods"

    Public Shared Function GetAbsolutePath(ByVal astrAppPath As String, _
                                           ByVal aPath As String) As String
        If (aPath = "") Then Return ""

        '   Normalize the application path
        aPath = aPath.Replace("$(AppPath)", astrAppPath)
        aPath = aPath.Replace("_(AppPath)", astrAppPath)
        Dim pathRoot As String = Path.GetPathRoot(aPath)
        If pathRoot = "" Then
            aPath = Path.Combine(astrAppPath, aPath)
        End If
        aPath = Path.GetFullPath(aPath)
        Return aPath
    End Function

    Public Function GetTextEntry(ByVal aCategory As String, _
                                 ByVal aKey As String, _
                                 ByVal aKeyAttribute As String, _
                                 ByRef aValue As String) As Boolean Implements IRTTranslator.GetTextEntry
        ' Without a server, or when the entry is missing or empty, the method returns False and
        ' leaves aValue unchanged.
        If m_TransServer Is Nothing Then
            Return (False)
        End If
        Dim strDictionaryKey As String = String.Empty
        Dim strValue As String = String.Empty
        If (BuildDictionaryKey(aCategory, aKey, aKeyAttribute, strDictionaryKey) = True) Then
            strValue = m_TransServer.GetAllDictonaryText(strDictionaryKey)
            If (strValue IsNot Nothing) AndAlso (strValue.Length > 0) Then
                aValue = strValue
                Return True
            End If
        End If

        Return False
    End Function

    '-----------------------------------------------------------------------

    Public Function BuildDictionaryKey(ByVal aCategory As String, _
                                       ByVal aKey As String, _
                                       ByVal aKeyAttribute As String, _
                                       ByRef aDictKey As String) As Boolean Implements IRTTranslator.BuildDictionaryKey
        ' The attribute "text" (matched case-sensitively), Nothing or an empty string gives three
        ' parts, such as Fdt.Dialog.Title; any other attribute is appended, such as
        ' Fdt.Dialog.Title.tooltip.
        If aKeyAttribute Is Nothing OrElse aKeyAttribute.Length = 0 OrElse aKeyAttribute = "text" Then
            aDictKey = FDT_CATEGORY & "." & aCategory & "." & aKey
        Else
            aDictKey = FDT_CATEGORY & "." & aCategory & "." & aKey & "." & aKeyAttribute
        End If

        ' Building a key never fails.
        Return True
    End Function

#End Region

End Class
