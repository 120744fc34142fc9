' Shared helpers that turn configuration strings into colors and fonts, load icons from file paths
' into a keyed table, check the Windows version, and call Win32 and uxtheme functions on control
' handles. The parsers return Nothing instead of throwing for most unusable input. For a Color,
' Nothing is the default structure, so callers test IsEmpty rather than comparing with a null
' reference. The message constants are the numbers that the SendMessage overloads below take,
' together with a control's handle.
Imports Microsoft.Win32
Imports System.Collections
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

Public Class CGUIHelpers

    'Generell constants for get and set color of controls over windows api
    Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Common-control messages start at &amp;H2000. CCM_SETBKCOLOR, SB_SETBKCOLOR and
    ''' PBM_SETBKCOLOR all evaluate to &amp;H2001, so a status bar and a progress bar take the same
    ''' background message.
    ''' </summary>
    Private Const CCM_FIRST As Integer = &H2000
    Private Const CCM_SETBKCOLOR As Integer = CCM_FIRST + 1

    ''' <summary>
    ''' Sequential layout keeps the four fields in the order left, top, right, bottom, matching the
    ''' Win32 RECT that the ByRef SendMessage overload lets the control fill in, for example with
    ''' SB_GETRECT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Dim left As Integer
        Dim top As Integer
        Dim right As Integer
        Dim bottom As Integer
    End Structure

    'Get rectangle of a statusbar part
    Public Const SB_GETRECT As Integer = &H40A

    'Get borders of a statusbar
    Public Const SB_GETBORDERS As Integer = &H407

    <DllImport("USER32.DLL", EntryPoint:="SendMessage")> _
     Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As Integer
    End Function

    ''' <summary>
    ''' In this overload the Integer array is marshalled as a pointer to its first element, which
    ''' suits messages such as SB_GETBORDERS that take an array.
    ''' </summary>
    <DllImport("USER32.DLL", EntryPoint:="SendMessage")> _
     Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam() As Integer) As Integer
    End Function

    <DllImport("USER32.DLL", EntryPoint:="SendMessage")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' When uxtheme.dll cannot be loaded, these imports throw at call time. SetNoWindowTheme and
    ''' GetWindowThemeByHandle catch that.
    ''' </summary>
    <DllImport("uxtheme.dll")> _
    Private Shared Function SetWindowTheme(ByVal HWnd As IntPtr, ByVal SubAppName As String, ByVal SubIdList As String) As Integer
    End Function

    <DllImport("uxtheme.dll")> _
 Private Shared Function GetWindowTheme(ByVal HWnd As IntPtr) As IntPtr
    End Function

    'Set BackColor of statusbar 
    Public Const SB_SETBKCOLOR As Integer = CCM_FIRST + 1

    'Set text and icon of statusbar panels
    Private Const SB_SETICON As Integer = WM_USER + 15
    ''' <summary>
    ''' SB_SETTEXT is the ANSI variant, WM_USER + 1.
    ''' </summary>
    Private Const SB_SETTEXTA As Integer = WM_USER + 1
    Private Const SB_SETTEXT As Integer = SB_SETTEXTA

    'Set BarColor from progressbar
    Public Const PBM_SETBARCOLOR As Integer = WM_USER + 9

    'Set BackColor from progressbar
    Public Const PBM_SETBKCOLOR As Integer = CCM_FIRST + 1

    ''' <summary>
    ''' Get corresponding color object stored as string value (defines different possible formats)
    ''' </summary>
    ''' <param name="aColorCfgString">color value as name, html value or comma separated components</param>
    Public Shared Function ColorFromConfiguration(ByVal aColorCfgString As String) As Color

        ' Accepted forms are a single known color name such as "Red", a single HTML color such as
        ' "#FF0000", or three or four comma-separated components.
        Const cColorSeparator = ","

        Dim nColorArgb As Array

        'replace HEX-Identifier
        Dim nColorString As String = aColorCfgString.Trim.Replace("0x", "&H")

        nColorArgb = nColorString.Split(cColorSeparator.ToCharArray)

        ' A single value is tried first as a known color name, then as HTML. An exception from
        ' FromHtml is swallowed, and the function falls through to Nothing.
        If (nColorArgb.Length = 1) Then
            Dim nColorName As Color = Color.FromName(CStr(nColorArgb.GetValue(0)))
            If (nColorName.IsKnownColor = True) Then
                Return nColorName
            Else
                Try
                    Dim nHtmlColor As Color = ColorTranslator.FromHtml(CStr(nColorArgb.GetValue(0)))
                    If nHtmlColor.IsEmpty = False Then
                        Return nHtmlColor
                    End If
                Catch ex As Exception

                End Try

                Return Nothing
            End If

        ElseIf ((nColorArgb.Length < 3) Or (nColorArgb.Length > 4)) Then
            Return Nothing

        Else
            Dim nArgb(nColorArgb.Length - 1) As Integer

            ' A component that is not numeric is skipped and stays 0 rather than rejecting the
            ' string, so "255,x,0" yields 255,0,0. A numeric value outside 0..255 ends the
            ' function with Nothing.
            For n As Integer = 0 To nColorArgb.Length - 1
                If (IsNumeric(CStr(nColorArgb.GetValue(n))) = True) Then
                    nArgb(n) = CInt(CStr(nColorArgb.GetValue(n)))
                    If Not (0 <= nArgb(n) And nArgb(n) <= 255) Then Return Nothing
                End If
            Next

            ' Three parts are R,G,B with alpha 255. With four parts the first is alpha, so
            ' "128,255,0,0" gives half-transparent red.
            If nColorArgb.Length = 3 Then
                Return Color.FromArgb(nArgb(0), nArgb(1), nArgb(2))
            ElseIf nColorArgb.Length = 4 Then
                Return Color.FromArgb(nArgb(0), nArgb(1), nArgb(2), nArgb(3))
            Else
                Return Nothing
            End If

        End If

    End Function

    ''' <summary>
    ''' Expects "family,size", for example "Arial,9", with the size in points. Any other number of
    ''' parts, or a size that is not numeric, gives Nothing. A size the Font constructor rejects
    ''' also gives Nothing, through the Catch.
    ''' </summary>
    Public Shared Function FontFromConfiguration(ByVal aFontCfgString As String) As Font

        Const cFontSeparator = ","

        Dim nFontArr() As String = aFontCfgString.Trim.Split(cFontSeparator.ToCharArray)

        If nFontArr.Length = 2 Then
            If IsNumeric(nFontArr(1)) Then
                Try
                    Dim nFont As Font
                    nFont = New Font(nFontArr(0), CSng(nFontArr(1)))

                    Return nFont

                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Rebuilds the target so that it holds the same keys as the source, each mapped to an Icon
    ''' loaded from the source's path string, or to Nothing when the file is missing. The old target
    ''' table is cleared before the caller's variable is replaced, so other references to it see it
    ''' empty. Keys and values must be strings; DirectCast throws on any other value type.
    ''' </summary>
    Public Shared Sub CopyHashTable(ByVal aSourceImageList As Hashtable, ByRef aTargetImageList As Hashtable)

        If aTargetImageList IsNot Nothing Then
            aTargetImageList.Clear()
        End If

        aTargetImageList = New Hashtable

        For Each nKey As String In aSourceImageList.Keys
            Dim nImageName As String = DirectCast(aSourceImageList(nKey), String)
            aTargetImageList.Add(nKey, CGUIHelpers.GetIconByPath(nImageName))
        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing only for a path that does not exist. An existing file that is not a valid
    ''' icon lets the Icon constructor's exception propagate.
    ''' </summary>
    Public Shared Function GetIconByPath(ByVal aPath As String) As Icon

        If IO.File.Exists(aPath) Then
            Dim nIcon As Icon

            nIcon = New Icon(aPath)
            Return nIcon
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Major version 6 or above is always True. Major 5 needs minor 1 or more, and anything below
    ''' major 5 is False: 5.0 gives False, 5.1 gives True, 4.9 gives False.
    ''' </summary>
    Public Shared Function IsWinXpOrGreater() As Boolean
        If Environment.OSVersion.Version.Major < 6 Then
            If Environment.OSVersion.Version.Major < 5 OrElse _
                                     Environment.OSVersion.Version.Minor < 1 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Set to the control no window theme
    ''' </summary>
    ''' <param name="aHWnd">Handle of control</param>
    ''' <returns>If failed return false</returns>
    Public Shared Function SetNoWindowTheme(ByVal aHWnd As IntPtr) As Boolean

        Try
            ' SetWindowTheme returns 0 on success, so the result is True only then. A failed load
            ' of the DLL gives False through the Catch.
            SetNoWindowTheme = (SetWindowTheme(aHWnd, "", "") = 0)

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gives IntPtr.Zero both when the window has no theme handle and when the call throws.
    ''' </summary>
    Public Shared Function GetWindowThemeByHandle(ByVal aHWnd As IntPtr) As IntPtr

        Try
            Return GetWindowTheme(aHWnd)

        Catch ex As Exception
            Return IntPtr.Zero
        End Try

    End Function

End Class
