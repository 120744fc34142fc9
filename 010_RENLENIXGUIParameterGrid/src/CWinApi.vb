Option Strict On
Option Explicit On 
Imports System.Drawing
Imports System.Reflection

''' <summary>
''' Diese Klasse beinhaltet Funktionen, die mit dem Betriebssystem kommunizieren. Das Problem mit diesen Funktionen ist, dass sie im .NET Framework nicht definiert sind
''' <br>und man somit auf die Funktionen aus der user32.dll zugreifen muss. Wir sind uns bewusst, dass mit dem Aufruf der Funktionen nicht aus aus dem Dotnet Framework
''' <br>plattformunabhängig sind</br>
''' <br>Bisher konnte aber kein plattformunabhängiger Weg gefunden werden, um folgendes Problem zu lösen:</br>
''' <br>Wenn wir in den Cellen unserer <c1:C1FlexGrid> Boxen verwenden, tritt bei der Verwendung eines theme (Vista) folgender Fehler auf:</br>
''' <example>
''' <br>1. Es werden für Combos die DropDown Liste nicht von unseren Styles "Weiss auf Blau" dargestellt, sondern es wird der Style von Microsoft verwendet.
''' <br>Dies kann umgegangen werden, indem der Combo-Box verboten wird, ein visual Style (theme) zu verwenden.</br>
''' <br>-> CWinApi.SetNoVisualStyles(Me.Handle)
''' </br>
''' <br>2. Der Rahmen um eine Combobox wird gezeichnet als sei ein Theme aktiv.
''' <br>Dies kann durch den Snapshot des TextFeldes umgegangen werden.</br>
''' <br>- Windows API Funktionen: GetTextWindowOfCombobox(fg.Handle)
''' <br>- CWinApi.TakeSnapshot(hWndText, bmpText.Width, bmpText.Height)
''' </br>
''' <br>3. Die Errorliste (Cell-Tooltip) wird breiter dargestellt als eine Zeile lang ist. Anstatt den Umbruch erst nach einem grossen wort durchzuführen (die Ursache ist nicht bekannt)
''' </br>
''' <br>4. Wenn ein default Wert definiert ist und dieser unteschiedlich geschrieben ist wie der Ganze Text der geteste definiert ist
''' <br>Beispiel: 30m ist definier, und das Testprogramm hat 30 Minuten definiert
''' <br>dann wird der Fehlerhafte Text in der Combobox angezeigt:  -> "30 Minuten"</br>
''' </example>
''' </summary>
''' <remarks>
''' Innerhalb dieser Funktionalität kann durch Programmänderungen eine Fehlfunktion auftreten. Solte eine auftreten, dann ist nur das hier angezeigte Problem zu lösen.
''' <br>Bei der Verwendung dieser dll und Funktionen müssen der Funktionsumfang getestet werden, um verfügbar zu stellen, ob nur die im Test festgehaltenen Funktionen auch
''' verwendet werden dürfen. Als Beispiel: Die Funktion <see cref="CWinApi.GetChildWindow(IntPtr)">GetChildWindow</see> darf in Grids verwendet werden, führt
''' aber bei Buttons anstatt der Child-Textblock Informationen zur Bildanzeige (nicht Vorhanden) in eine Abstrusen Grösse.
''' </remarks>
Public Class CWinApi

    Private Declare Function SendMessage Lib "USER32.DLL" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer) As Integer
    Private Declare Function GetWindow Lib "USER32.DLL" Alias "GetWindow" (ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
    Private Declare Function GetClientRect Lib "USER32.DLL" Alias "GetClientRect" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Integer
    Private Declare Function GetClassName Lib "user32.dll" Alias "GetClassName" (ByVal hwnd As Integer, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Function IsThemeActive Lib "uxtheme.dll" () As Boolean
    Private Declare Function SetWindowTheme Lib "uxtheme.dll" (ByVal hWnd As IntPtr, ByVal SubAppName As String, ByVal SubIdList As String) As Integer

    Private Const WM_PRINT As Integer = &H317
    Private Const PRF_CLIENT As Integer = &H4
    Private Const PRF_NON_CLIENT As Integer = &H2
    Private Const PRF_CHILDREN As Integer = &H10
    Private Const COMBINED_PRINTFLAGS As Integer = (PRF_NON_CLIENT Or PRF_CLIENT Or PRF_CHILDREN)
    Private Const GW_CHILD As Integer = &H5
    Private Const GW_HWNDNEXT As Integer = &H2

    Private Const WM_USER As Integer = &H400
    Private Const TTM_SETMAXTIPWIDTH As Integer = WM_USER + &H18

    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Mit folgender Funktion kann der Text der Combobox gezeichnet werden und die weisse Fläche bleibt dem cell Style Background überlassen.
    ''' <br>Sie kann effektiv beim Treffen der Zuweisung am Text angewendet werden. GetTextWindowOfCombobox(Me.Handle)</br>
    ''' </summary>
    ''' <param name="WindowHandle">C1.Win.C1FlexGrid.C1FlexGrid:</param>
    Public Overloads Shared Function TakeSnapshot(ByVal WindowHandle As IntPtr, ByVal ImageWidth As Integer, ByVal ImageHeight As Integer) As Image
        Dim outputImg As Image
        Dim outputGraphics As Graphics
        Dim outputHDC As IntPtr

        ' ImageWidth and ImageHeight must be positive, or the Bitmap constructor throws. The
        ' caller owns the returned image and has to dispose it.
        outputImg = New Bitmap(ImageWidth, ImageHeight)
        outputGraphics = Graphics.FromImage(outputImg)
        outputHDC = outputGraphics.GetHdc()

        ' WM_PRINT asks the window to paint itself into the bitmap's device context.
        ' COMBINED_PRINTFLAGS is &H2 Or &H4 Or &H10 = &H16, so the frame, the client area and the
        ' child windows are all drawn. A window that ignores WM_PRINT leaves the bitmap blank.
        SendMessage(WindowHandle, WM_PRINT, outputHDC, COMBINED_PRINTFLAGS)
        ' The HDC has to be released before the Graphics is disposed, and the Graphics must not be
        ' used between GetHdc and ReleaseHdc.
        outputGraphics.ReleaseHdc(outputHDC)
        outputGraphics.Dispose()
        Return outputImg
    End Function

    Private Shared Function GetClassName(ByVal hWnd As Integer) As String
        Dim t_Buff As New System.Text.StringBuilder(256)
        GetClassName(hWnd, t_Buff, 256)
        Return t_Buff.ToString
    End Function

    Public Shared Function GetTextWindowOfCombobox(ByVal hWnd As IntPtr) As IntPtr
        Dim hWndText As IntPtr
        Dim hWndParent As IntPtr
        ' Takes the first child window and then its next sibling, so the result is the second
        ' child. GetWindow gives IntPtr.Zero when either step finds no window.
        hWndParent = GetWindow(hWnd, GW_CHILD)
        hWndText = GetWindow(hWndParent, GW_HWNDNEXT)
        Return hWndText
    End Function

    Public Shared Function GetChildWindow(ByVal hWnd As IntPtr) As IntPtr
        Dim hWndChild As IntPtr
        ' Gives IntPtr.Zero when hWnd has no child window.
        hWndChild = GetWindow(hWnd, GW_CHILD)
        Return hWndChild
    End Function

    Public Shared Function GetClientSize(ByVal hWnd As IntPtr) As System.Drawing.Size
        Dim r As RECT
        ' GetClientRect returns zero on failure. In that case an empty Size (0, 0) is returned
        ' instead of throwing.
        If GetClientRect(hWnd, r) <> 0 Then
            Return New Size(r.right - r.left, r.bottom - r.top)
        End If
        Return New Size
    End Function

    Public Shared Function IsWinXpOrGreater() As Boolean
        If System.Environment.OSVersion.Version.Major < 6 Then
            ' Only major 6 or higher, or major 5 with minor 1 or higher, counts. 5.0 gives False
            ' and 5.1 gives True. 6.0 gives True because the minor check is skipped there.
            If System.Environment.OSVersion.Version.Major < 5 OrElse System.Environment.OSVersion.Version.Minor < 1 Then
                Return False
            End If
        End If
        Return True
    End Function
    Public Shared Sub SetNoVisualStyles(ByVal hWnd As IntPtr)
        ' AndAlso matters here: IsThemeActive from uxtheme.dll is only called once the version
        ' check has passed. The return value of SetWindowTheme is not checked.
        If IsWinXpOrGreater() AndAlso IsThemeActive() Then
            Dim ret As Integer = SetWindowTheme(hWnd, "", "")
        End If
    End Sub
    Public Shared Function IsVisualStylesActive() As Boolean
        If IsWinXpOrGreater() AndAlso IsThemeActive() Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Ermöglich das Setzen einer MaxTooltipWidth, funktioniert aber im Vista bei grossen Text nicht richtig.
    ''' die Breite kann grösser sein als die gesetzte MaxWidth. Es wartet bis ein grösseres Wort kohmt und 
    ''' setzt erst dannach einen Umbruch ?????
    ''' </summary>
    Public Shared Function SetTooltipMaxWidth(ByVal tooltipCtl As ToolTip, ByVal maxWidth As Integer) As Integer

        Try
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.GetProperty Or BindingFlags.NonPublic

            ' ToolTip exposes its window handle only through a non-public Handle property, which
            ' is read here by reflection. If reading it or sending the message throws, the caller
            ' gets -1.
            Dim handle As IntPtr = CType(tooltipCtl.GetType().InvokeMember("Handle", flags, Nothing, tooltipCtl, Nothing), IntPtr)
            ' TTM_SETMAXTIPWIDTH is WM_USER + &H18 = &H418. maxWidth is given in pixels, and the
            ' result of SendMessage is passed straight through.
            Return SendMessage(handle, TTM_SETMAXTIPWIDTH, IntPtr.Zero, maxWidth)
        Catch
            Return -1
        End Try

    End Function

End Class
