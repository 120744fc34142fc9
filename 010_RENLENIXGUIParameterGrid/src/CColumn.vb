' Translates a column token such as "VALUE" or "BORDER_RIGHT" into the shared column key string
' that the grid code uses to find its columns, for example gridParamView.Cols(CColumn.Value). The
' shared fields hold these keys, and FromDTMCommonName maps each known token to one of them.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.GUI.Interface
Imports C1.Win.C1FlexGrid

Public Class CColumn
    ''' <summary>
    ''' Each shared field is a public, writable column key. Code elsewhere looks up grid columns by
    ''' these strings, so changing a field changes which column is found.
    ''' </summary>
    Public Shared BorderLeft As String = "BorderLeft"
    Public Shared Element As String = "Element"
    Public Shared Name As String = "Name"
    Public Shared Index As String = "Index"
    Public Shared Label As String = "Label"
    Public Shared Value As String = "Value"
    Public Shared Unit As String = "Unit"
    Public Shared Icon As String = "Icon"
    Public Shared SourceIcon As String = "SourceIcon"
    Public Shared StateIcon As String = "StateIcon"
    Public Shared ValueIcon As String = "ValueIcon"
    Public Shared ParameterIcon As String = "ParameterIcon"
    Public Shared BorderRight As String = "BorderRight"

    ''' <summary>
    ''' aXMLColumn must not be Nothing, because Trim is called on it. Surrounding blanks are removed
    ''' before matching, so " VALUE " gives the Value key. "ID" maps to the Name key and
    ''' "STATUS_ICON" maps to StateIcon.
    ''' </summary>
    Public Shared Function FromDTMCommonName(ByVal aXMLColumn As String) As String
        Dim lXMLColumn As String = aXMLColumn.Trim()
        Select Case lXMLColumn
            Case "BORDER_LEFT"
                Return BorderLeft
            Case "PARAM_ICON"
                Return ParameterIcon
            Case "LABEL"
                Return Label
            Case "SOURCE_ICON"
                Return SourceIcon
            Case "STATUS_ICON"
                Return StateIcon
            Case "ICON"
                Return Icon
            Case "VALUE"
                Return Value
            Case "VALUE_ICON"
                Return ValueIcon
            Case "UNIT"
                Return Unit
            Case "ELEMENT"
                Return Element
            Case "INDEX"
                Return Index
            Case "ID"
                Return Name
            Case "BORDER_RIGHT"
                Return BorderRight
        End Select
        ' A token that matches no case ends up here, so the caller gets String.Empty rather than
        ' an exception.
        Return String.Empty
    End Function


End Class
