' Extends the WinForms status bar so the bar and its panels can have separate background colours
' and configurable panel borders, with or without the window's visual-style theme. Each public
' setter calls UpdateBorderStyle, UpdatePanelOwnerDraw or UpdateGradientColor, which set the
' shared flags m_PanelOwnerDraw and m_GradientBackcolor from the stored colours, widths and
' m_VisualStyles. WndProc intercepts painting only while one of those flags is set and sends it to
' OnPaint, which draws either a vertical gradient or the bar colour around the panel areas. Panels
' are drawn through OnDrawItem, which paints the panel background and border when visual styles
' are off, and then through the DrawItem handler, which draws the icon and text. Geometry comes
' from native status-bar messages that return panel bounds and border widths.
Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports MIDETRA.DTM.GUI.Interface

Namespace StatusBar

  Public Class CColoredStatusbar
    Inherits System.Windows.Forms.StatusBar
#Region "Constants"
    ''' <summary>
    ''' This top border width replaces PanelBorderTopWidth while visual styles are active; see the
    ''' public GetPanelClientRectangle.
    ''' </summary>
    Private Const m_DefaultPanelBorderTopWidth As Integer = 2
    Private Const m_DefaultPanelBorderGapWidth As Integer = 2

    ''' <summary>
    ''' This gap width replaces PanelBorderGapWidth while visual styles are active.
    ''' </summary>
    Private Const m_DefaultVSPanelBorderGapWidth As Integer = 4
#End Region
#Region "Private variables"
    Private m_BackColor As Color = SystemColors.Control
    Private m_PanelBackColor As Color = SystemColors.Control
    Private m_PanelOwnerDraw As Boolean = False
    Private m_PanelBorderStyle As StatusBarPanelBorderStyle = StatusBarPanelBorderStyle.None
    ''' <summary>
    ''' Both widths start at 2, which is the value UpdatePanelOwnerDraw treats as needing no owner
    ''' drawing.
    ''' </summary>
    Private m_PanelBorderTopWidth As Integer = 2
    Private m_PanelBorderGapWidth As Integer = 2
    Private m_PanelContentIndent As Integer = 0
    ''' <summary>
    ''' True when the window had a theme handle at construction or at the last successful
    ''' SetNoVisualStyles call; most geometry and drawing paths branch on it.
    ''' </summary>
    Private m_VisualStyles As Boolean = False
    ''' <summary>
    ''' Recomputed only while visual styles are on; with them off it keeps its last value, but
    ''' OnPaint and WndProc also require m_VisualStyles before they use it.
    ''' </summary>
    Private m_GradientBackcolor As Boolean = False
    ''' <summary>
    ''' These factors are paired index by index with vsXpBlendPositions (22 each, positions running
    ''' from 0 to 1) and shape the vertical gradient in OnPaint.
    ''' </summary>
    Private vsXpBlendFactors() As Single = {0.0F, 0.238095239F, 0.476190478F, 0.7619048F, 0.9047619F, 1.0F, 1.0F, _
                                     1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 0.952380955F, _
                                     0.9047619F, 0.8095238F, 0.6666667F, 0.8095238F, 0.8095238F}
    Private vsXpBlendPositions() As Single = {0.0F, 0.04761905F, 0.0952381F, 0.142857149F, 0.1904762F, 0.238095239F, _
                                         0.2857143F, 0.333333343F, 0.3809524F, 0.428571433F, 0.476190478F, 0.5238096F, _
                                         0.5714286F, 0.6190476F, 0.6666667F, 0.714285731F, 0.7619048F, 0.8095238F, _
                                         0.857142866F, 0.9047619F, 0.952380955F, 1.0F}
#End Region

#Region "Construction area"
    Public Sub New()
      MyBase.New()

      'This call is required by the Windows.Forms Form Designer.
      Me.InitializeComponent()

      ' Reading Me.Handle creates the native window if it does not exist yet, so the theme lookup
      ' runs against a real handle; before XP, visual styles are treated as off.
      Dim hTheme As IntPtr
      If CGUIHelpers.IsWinXpOrGreater Then
        hTheme = CGUIHelpers.GetWindowThemeByHandle(Me.Handle)
        If hTheme.Equals(IntPtr.Zero) Then
          Me.m_VisualStyles = False
        Else
          Me.m_VisualStyles = True
        End If
      Else
        Me.m_VisualStyles = False
      End If

      ' Hide the SizingGrip in any situation.
      MyBase.SizingGrip = False
    End Sub
#End Region

#Region "Private methods"

    ''' <summary>
    ''' Asks the native control for the rectangle of the panel at index aItem and converts its edges
    ''' to a size, e.g. left 10 and right 110 give Width 100; a zero reply yields Rectangle.Empty.
    ''' </summary>
    Private Function GetStatusbarPanelBounds(ByVal aItem As Integer) As Rectangle
      Dim vRect As CGUIHelpers.RECT
      Dim vNativeRet As Integer

      vRect = New CGUIHelpers.RECT
      vNativeRet = CGUIHelpers.SendMessage(Me.Handle, _
                       1034, _
                       aItem, _
                       vRect)
      If Convert.ToBoolean(vNativeRet) Then
        Return New Rectangle(vRect.left, _
            vRect.top, _
            vRect.right - vRect.left, _
            vRect.bottom - vRect.top)
      Else
        Return System.Drawing.Rectangle.Empty
      End If
    End Function

    ''' <summary>
    ''' Returns a three-element array, all zero when the native call returns zero (no borders
    ''' known). Element 2 is used as the spacing between panels.
    ''' </summary>
    Private Function GetStatusbarBorders() As Integer()
      Dim vNativeRet As Integer
      Dim vBorders() As Integer

      ' Both paths return three elements, so callers can read element 2 without checking the
      ' length.
      vBorders = New Integer(2) {}
      vNativeRet = CGUIHelpers.SendMessage(Me.Handle, _
                                    1031, _
                                    0, _
                                    vBorders)
      If Convert.ToBoolean(vNativeRet) Then
        Return vBorders
      Else
        Return New Integer(2) {}
      End If
    End Function

    Private Function SetStatusbarBackcolor(ByVal aColor As Color) As Boolean
      Dim vNativeRet As Integer
      Dim vColorRef As Integer

      ' The colour is sent as a Win32 colour value, so alpha is not passed on. The message returns
      ' the previous colour, so its return value does not signal failure.
      vColorRef = ColorTranslator.ToWin32(aColor)
      vNativeRet = CGUIHelpers.SendMessage(Me.Handle, _
                            8193, _
                            0, _
                            vColorRef)
      ' Because the result is always True, the BackColor setter always stores the new colour.
      Return True
    End Function

    ''' <summary>
    ''' With visual styles off, every panel gets no native border because OnDrawItem draws its own
    ''' sunken border; with them on, the chosen style goes to the native panels. Only panels present
    ''' at the time of the call are updated.
    ''' </summary>
    Private Sub UpdateBorderStyle()
      Dim vStatusBarPanelBorderStyle As StatusBarPanelBorderStyle
      Dim vCurrentStatusbarPanel As StatusBarPanel

      vStatusBarPanelBorderStyle = Me.m_PanelBorderStyle
      If Not Me.m_VisualStyles Then
        vStatusBarPanelBorderStyle = StatusBarPanelBorderStyle.None
      End If

      For Each vCurrentStatusbarPanel In Me.Panels
        vCurrentStatusbarPanel.BorderStyle = vStatusBarPanelBorderStyle
      Next vCurrentStatusbarPanel
    End Sub

    ''' <summary>
    ''' Owner drawing is needed when the panel and bar colours differ in ARGB, or, with visual
    ''' styles off, when a border style is set or the top or gap width is not 2. E.g. equal colours,
    ''' border None and widths 2 and 2 give False; setting the gap to 3 gives True. With no panels,
    ''' or with ShowPanels off, the flag keeps its previous value.
    ''' </summary>
    Private Sub UpdatePanelOwnerDraw()
      If (Me.Panels.Count > 0) AndAlso Me.ShowPanels Then

        Me.PanelOwnerDraw = ((Not (Me.m_PanelBackColor.ToArgb = Me.m_BackColor.ToArgb)) Or _
                           ((Not Me.m_VisualStyles) And _
                           ((Not (Me.m_PanelBorderStyle = StatusBarPanelBorderStyle.None)) Or _
                           (Not (Me.m_PanelBorderTopWidth = 2)) Or (Not (Me.m_PanelBorderGapWidth = 2)))))
      End If
    End Sub

    ''' <summary>
    ''' A gradient is wanted when the bar colour is not the system Control colour, or when the panel
    ''' colour differs from the bar colour.
    ''' </summary>
    Private Sub UpdateGradientColor()
      If Me.m_VisualStyles Then
        Me.m_GradientBackcolor = _
                   (Not (Me.m_BackColor.ToArgb = SystemColors.Control.ToArgb)) Or _
                   (Not (Me.m_PanelBackColor.ToArgb = Me.m_BackColor.ToArgb))
      End If
    End Sub

    ''' <summary>
    ''' Switches every current panel between OwnerDraw and Text style; only owner-drawn panels raise
    ''' DrawItem, which is the path into OnDrawItem and DrawPanel.
    ''' </summary>
    Private Sub OnPanelOwnerDrawChanged()
      Dim vCurrentStatusbarPanel As StatusBarPanel

      For Each vCurrentStatusbarPanel In Me.Panels
        If Me.m_PanelOwnerDraw Then
          vCurrentStatusbarPanel.Style = StatusBarPanelStyle.OwnerDraw
        Else
          vCurrentStatusbarPanel.Style = StatusBarPanelStyle.Text
        End If
      Next vCurrentStatusbarPanel
    End Sub

#End Region

#Region "Private properties"

    ''' <summary>
    ''' The setter reapplies panel styles even when the value is unchanged.
    ''' </summary>
    Private Property PanelOwnerDraw() As Boolean
      Get
        Return Me.m_PanelOwnerDraw
      End Get
      Set(ByVal Value As Boolean)
        Me.m_PanelOwnerDraw = Value
        Me.OnPanelOwnerDrawChanged()
      End Set
    End Property

    ''' <summary>
    ''' Starts from the native panel rectangle and trims it to the area where the panel background
    ''' is painted. Every panel except the last loses (aBorderRightWidth - borders(2)) from its
    ''' width, and the top aBorderTopWidth rows are removed. E.g. width 100, native gap 2 and right
    ''' width 4 give 98; control height 22 and top width 2 give Y 2 and Height 20.
    ''' </summary>
    Private Function GetPanelClientRectangle( _
            ByVal aPanel As StatusBarPanel, _
            ByVal aBorderTopWidth As Integer, _
            ByVal aBorderRightWidth As Integer _
          ) As Rectangle

      Dim vPanelIndex As Integer
      Dim vPanelRect As Rectangle
      Dim vBorders() As Integer
      Dim vBorderBorderSize As Integer

      vPanelIndex = Me.Panels.IndexOf(aPanel)

      vPanelRect = Me.GetStatusbarPanelBounds(vPanelIndex)

      vBorders = Me.GetStatusbarBorders()
      vBorderBorderSize = vBorders(2)

      If vPanelIndex < Me.Panels.Count - 1 Then
        vPanelRect.Width -= (aBorderRightWidth - vBorderBorderSize)
      End If

      vPanelRect.Y = aBorderTopWidth
      vPanelRect.Height = Me.Height - aBorderTopWidth

      ' Compensating the border drawn by border3DStyle
      If (Not Me.m_VisualStyles) AndAlso (Not (Me.m_PanelBorderStyle = StatusBarPanelBorderStyle.None)) Then
        ' Shrinks the rectangle by one pixel per side so the sunken border that OnDrawItem draws
        ' one pixel outside it stays visible.
        vPanelRect = Rectangle.Inflate(vPanelRect, -1, -1)
      End If

      Return vPanelRect
    End Function

    ''' <summary>
    ''' Widens a caller-supplied rectangle toward full panel size. Each panel except the last grows
    ''' by the gap width (doubled under visual styles), twice the content indent and the native gap,
    ''' and the height grows by the top width. E.g. with visual styles, gap 4, indent 0 and native
    ''' gap 2, the width grows by 10; without visual styles and with gap 2, it grows by 4.
    ''' </summary>
    Private Function GetPanelRectangleByBaseRectangle( _
          ByVal aPanel As StatusBarPanel, _
          ByVal aBaseRectangle As Rectangle, _
          ByVal aBorderTopWidth As Integer, _
          ByVal aBorderRightWidth As Integer _
        ) As Rectangle

      Dim vPanelIndex As Integer
      Dim vPanelRectangle As Rectangle
      Dim vBorders() As Integer
      Dim vBorderBorderSize As Integer

      vPanelIndex = Me.Panels.IndexOf(aPanel)
      vPanelRectangle = New Rectangle(aBaseRectangle.Location, aBaseRectangle.Size)

      vBorders = Me.GetStatusbarBorders()
      vBorderBorderSize = vBorders(2)

      If vPanelIndex < Me.Panels.Count - 1 Then
        If Me.m_VisualStyles Then
          vPanelRectangle.Width += aBorderRightWidth * 2 + Me.m_PanelContentIndent * 2 + vBorderBorderSize
        Else
          vPanelRectangle.Width += aBorderRightWidth + vBorderBorderSize + Me.m_PanelContentIndent * 2
        End If
      End If

      vPanelRectangle.Height += aBorderTopWidth

      ' Compensating the border drawn by border3DStyle
      If (Not Me.m_VisualStyles) AndAlso (Not (Me.m_PanelBorderStyle = StatusBarPanelBorderStyle.None)) Then
        ' Undoes the one-pixel inset that the client rectangle applies when a border is drawn.
        vPanelRectangle = Rectangle.Inflate(vPanelRectangle, 1, 1)
      End If

      Return vPanelRectangle
    End Function

#End Region

#Region "Protected & private helpers"

#Region ""

    ''' <summary>
    ''' DrawItem is raised from MyBase.OnDrawItem, so this runs after OnDrawItem has painted the
    ''' background and swapped in its own Graphics and clipped bounds when visual styles are off.
    ''' </summary>
    Private Sub CColoredStatusbar_DrawItem(sender As System.Object, _
                sbdevent As System.Windows.Forms.StatusBarDrawItemEventArgs) _
                   Handles MyBase.DrawItem

      Me.DrawPanel(sbdevent)
    End Sub

#End Region

    ''' <summary>
    ''' Draws the panel icon and then its text inside sbdevent.Bounds; empty bounds skip all
    ''' drawing.
    ''' </summary>
    Private Sub DrawPanel( _
          ByVal sbdevent As StatusBarDrawItemEventArgs _
        )
      Dim vIcon As Icon
      Dim vIconBitmap As Bitmap
      Dim vIconLocation As Point
      Dim vBounds As Rectangle
      Dim vIconSize As Integer
      Dim vIconRectangle As Rectangle
      Dim vVerticalIconIndent As Integer
      Dim vTextFormat As StringFormat
      Dim vTextBrush As SolidBrush
      Dim vTextRectangle As Rectangle
      Dim vTextLayoutRectangle As RectangleF
      Dim vVerticalTextFontIndent As Integer
      Dim vHorizontalGapSize As Integer
      Dim vBorders() As Integer

      If sbdevent.Bounds.IsEmpty Then
        Exit Sub
      End If

      vIcon = sbdevent.Panel.Icon
      vIconLocation = sbdevent.Bounds.Location
      vBounds = sbdevent.Bounds
      vBounds = New Rectangle(vIconLocation, vBounds.Size)

      vIconRectangle = Rectangle.Empty

      ' vVerticalIconIndent is half the height difference. An icon at least as tall as the bounds
      ' starts at the top and is drawn unscaled; a shorter one is centred by a negative inflate,
      ' e.g. icon 16 and bounds 20 give -2, so Y moves down 2 and Height becomes 16.
      If Not vIcon Is Nothing Then
        vIconSize = vIcon.Height - vBounds.Height
        vVerticalIconIndent = vIconSize \ 2

        If vVerticalIconIndent >= 0 Then
          vIconRectangle = New Rectangle(vBounds.Location, _
                            vBounds.Size)
        Else
          vIconRectangle = Rectangle.Inflate(vBounds, 0, vVerticalIconIndent)
        End If

        vIconRectangle.Width = vIcon.Width
        ' Text-only panels use the same 1 + PanelContentIndent offset, so icon panels and text
        ' panels line up.
        vIconRectangle.X += 1 + Me.m_PanelContentIndent
        vIconBitmap = vIcon.ToBitmap
        sbdevent.Graphics.DrawImageUnscaled( _
                vIconBitmap, _
                vIconRectangle)
        vIconBitmap.Dispose()
      End If

      If Not (sbdevent.Panel.Text = String.Empty) Then
        ' Text is centred the same way, using integer division that truncates toward zero; e.g.
        ' font height 14 and bounds 20 give -3, so the text box starts 3 pixels lower and is 14
        ' high.
        If sbdevent.Font Is Nothing Then
          vVerticalTextFontIndent = 0
        Else
          vVerticalTextFontIndent = (sbdevent.Font.Height - vBounds.Height) \ 2
        End If

        vTextRectangle = Rectangle.Inflate(vBounds, 0, vVerticalTextFontIndent)
        ' With an icon, the text starts after the icon plus the native panel gap and ends at the
        ' panel's right edge.
        If Not vIconRectangle.IsEmpty Then
          vBorders = Me.GetStatusbarBorders()
          vHorizontalGapSize = vBorders(2)

          vTextRectangle.X = vIconRectangle.Right + vHorizontalGapSize
          vTextRectangle.Width = vBounds.Right - vTextRectangle.X
        Else
          vTextRectangle.X += 1 + Me.m_PanelContentIndent
        End If

        vTextLayoutRectangle = New RectangleF(vTextRectangle.Left, vTextRectangle.Top, vTextRectangle.Width, _
              vTextRectangle.Height)

        ' Text that does not fit is cut with an ellipsis. It is drawn in the control's Font and
        ' ForeColor, while the event's font only sets the vertical offset.
        vTextFormat = New StringFormat()
        vTextFormat.Trimming = StringTrimming.EllipsisCharacter

        vTextBrush = New SolidBrush(Me.ForeColor)
        sbdevent.Graphics.DrawString( _
            sbdevent.Panel.Text, _
            Me.Font, _
            vTextBrush, _
            vTextLayoutRectangle, _
            vTextFormat)
        vTextBrush.Dispose()
        vTextFormat.Dispose()
      End If
    End Sub

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Removes the window theme and returns the helper's result; only on success are visual styles
    ''' detected again and the border style and owner drawing refreshed.
    ''' </summary>
    Public Function SetNoVisualStyles() As Boolean
      Dim vResult As Boolean
      Dim hTheme As IntPtr

      vResult = CGUIHelpers.SetNoWindowTheme(Me.Handle)
      If vResult Then
        If CGUIHelpers.IsWinXpOrGreater Then
          hTheme = CGUIHelpers.GetWindowThemeByHandle(Me.Handle)
          If hTheme.Equals(IntPtr.Zero) Then
            Me.m_VisualStyles = False
          Else
            Me.m_VisualStyles = True
          End If
        Else
          Me.m_VisualStyles = False
        End If

        Me.UpdateBorderStyle()
        Me.UpdatePanelOwnerDraw()
      End If

      Return vResult
    End Function

#End Region

#Region "Public properties"
    Public ReadOnly Property VisualStyles() As Boolean
      Get
        Return Me.m_VisualStyles
      End Get
    End Property

    ''' <summary>
    ''' The setter reapplies panel borders and owner drawing even when the value is the same.
    ''' </summary>
    Public Property PanelBorderStyle() As StatusBarPanelBorderStyle
      Get
        Return Me.m_PanelBorderStyle
      End Get
      Set(ByVal Value As StatusBarPanelBorderStyle)
        Me.m_PanelBorderStyle = Value
        Me.UpdateBorderStyle()
        Me.UpdatePanelOwnerDraw()
      End Set
    End Property

    Public Property PanelBackColor() As Color
      Get
        Return Me.m_PanelBackColor
      End Get
      Set(ByVal Value As Color)
        ' Colours are compared by ARGB, so a named colour and an unnamed colour with the same
        ' value count as unchanged.
        If Not (Me.m_PanelBackColor.ToArgb = Value.ToArgb) Then
          Me.m_PanelBackColor = Value
          Me.UpdatePanelOwnerDraw()
          Me.UpdateGradientColor()
        End If
      End Set
    End Property

    Public Property PanelBorderTopWidth() As Integer
      Get
        Return m_PanelBorderTopWidth
      End Get
      Set(ByVal Value As Integer)
        If Me.m_PanelBorderTopWidth <> Value Then
          Me.m_PanelBorderTopWidth = Value
          Me.UpdatePanelOwnerDraw()
        End If
      End Set
    End Property

    Public Property PanelBorderGapWidth() As Integer
      Get
        Return m_PanelBorderGapWidth
      End Get
      Set(ByVal Value As Integer)
        If Me.m_PanelBorderGapWidth <> Value Then
          Me.m_PanelBorderGapWidth = Value
          Me.UpdatePanelOwnerDraw()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Changing the indent recomputes no flag and triggers no repaint; the value is read during
    ''' later drawing and rectangle calculations.
    ''' </summary>
    Public Property PanelContentIndent() As Integer
      Get
        Return m_PanelContentIndent
      End Get
      Set(ByVal Value As Integer)
        If Me.m_PanelContentIndent <> Value Then
          Me.m_PanelContentIndent = Value
        End If
      End Set
    End Property

    ''' <summary>
    ''' Public form of the client-rectangle calculation; with visual styles on, the
    ''' PanelBorderTopWidth and PanelBorderGapWidth settings are replaced by 2 and 4.
    ''' </summary>
    Public Function GetPanelClientRectangle( _
          ByVal aPanel As StatusBarPanel _
        ) As Rectangle

      Dim vBorderTopWidth As Integer
      Dim vBorderRightWidth As Integer
      Dim vPanelClientRect As Rectangle

      vBorderTopWidth = Me.m_PanelBorderTopWidth
      vBorderRightWidth = Me.m_PanelBorderGapWidth

      If Me.m_VisualStyles Then
        vBorderTopWidth = CColoredStatusbar.m_DefaultPanelBorderTopWidth
        vBorderRightWidth = CColoredStatusbar.m_DefaultVSPanelBorderGapWidth
      End If

      vPanelClientRect = Me.GetPanelClientRectangle(aPanel, _
                           vBorderTopWidth, _
                           vBorderRightWidth)

      Return vPanelClientRect
    End Function

    ''' <summary>
    ''' Applies the same width substitution as GetPanelClientRectangle before widening
    ''' aBaseRectangle.
    ''' </summary>
    Public Function GetPanelRectangleByBaseRectangle( _
          ByVal aPanel As StatusBarPanel, _
          ByVal aBaseRectangle As Rectangle _
        ) As Rectangle

      Dim vBorderTopWidth As Integer
      Dim vBorderRightWidth As Integer
      Dim vPanelClientRect As Rectangle

      vBorderTopWidth = Me.m_PanelBorderTopWidth
      vBorderRightWidth = Me.m_PanelBorderGapWidth

      If Me.m_VisualStyles Then
        vBorderTopWidth = CColoredStatusbar.m_DefaultPanelBorderTopWidth
        vBorderRightWidth = CColoredStatusbar.m_DefaultVSPanelBorderGapWidth
      End If

      vPanelClientRect = Me.GetPanelRectangleByBaseRectangle(aPanel, _
                          aBaseRectangle, _
                          vBorderTopWidth, _
                          vBorderRightWidth)

      Return vPanelClientRect
    End Function

#End Region

#Region "Public overridable properties"

    ''' <summary>
    ''' Shadows Control.BackColor, so the base property keeps its own value. The colour is pushed to
    ''' the native bar, and the owner-draw and gradient flags are recomputed, only when the ARGB
    ''' value changes.
    ''' </summary>
    <Browsable(True), _
      DefaultValue(GetType(Color), "Control"), _
      AmbientValue(GetType(Color), "Empty")> _
    Public Shadows Property BackColor() As Color
      Get
        Return m_BackColor
      End Get
      Set(ByVal Value As Color)
        If Not (Me.m_BackColor.ToArgb = Value.ToArgb) Then
          If Me.SetStatusbarBackcolor(Value) Then
            Me.m_BackColor = Value
            Me.UpdatePanelOwnerDraw()
            Me.UpdateGradientColor()
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' The getter always reports False and the setter discards its value, which matches the
    ''' constructor turning the base grip off.
    ''' </summary>
    Public Shadows Property SizingGrip() As Boolean
      Get
        Return False
      End Get
      Set(ByVal Value As Boolean)

      End Set
    End Property

#End Region

#Region "Public & protected overridable methods"
    ''' <summary>
    ''' Paints only the bar background and never calls the base method. With visual styles and a
    ''' gradient wanted, the clip area is filled with a vertical gradient from BackColor to
    ''' PanelBackColor. Otherwise, in owner-draw mode, each panel client rectangle is excluded and
    ''' the rest is cleared with BackColor, so panel areas painted by OnDrawItem are left alone. In
    ''' any other state nothing is drawn.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
      Dim vBackColor1 As Color, vBackColor2 As Color
      Dim vGradientBrush As System.Drawing.Drawing2D.LinearGradientBrush
      Dim vBlend As System.Drawing.Drawing2D.Blend
      Dim vStatusBarPanel As StatusBarPanel
      Dim vClientRect As Rectangle
      'Cannot use base menthod, because VS themes damage back color.

      If Me.m_VisualStyles AndAlso Me.m_GradientBackcolor Then
        vBackColor1 = Me.m_BackColor
        vBackColor2 = Me.m_PanelBackColor

        ' A gradient brush cannot be built on a zero-sized rectangle, which is why the size is
        ' checked first.
        If (e.ClipRectangle.Height > 0) And (e.ClipRectangle.Width > 0) Then

          vGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush( _
                                    e.ClipRectangle, vBackColor1, vBackColor2, _
                                    System.Drawing.Drawing2D.LinearGradientMode.Vertical)
          vBlend = New System.Drawing.Drawing2D.Blend
          vBlend.Factors = vsXpBlendFactors
          vBlend.Positions = vsXpBlendPositions
          vGradientBrush.Blend = vBlend

          e.Graphics.FillRectangle(vGradientBrush, e.ClipRectangle)
          vGradientBrush.Dispose()
        End If
      ElseIf Me.m_PanelOwnerDraw Then
        For Each vStatusBarPanel In Me.Panels
          vClientRect = Me.GetPanelClientRectangle(vStatusBarPanel)
          e.Graphics.ExcludeClip(vClientRect)
        Next vStatusBarPanel

        e.Graphics.Clear(Me.BackColor)
      End If
    End Sub

    ''' <summary>
    ''' With visual styles on, the event goes unchanged to the base and then to DrawPanel. Otherwise
    ''' the panel client rectangle is filled with PanelBackColor on a Graphics created here, a
    ''' sunken border is drawn one pixel outside it when a border style is set, and the event is
    ''' rebuilt with that Graphics and rectangle so DrawPanel draws clipped inside it.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(ByVal sbdievent As System.Windows.Forms.StatusBarDrawItemEventArgs)
      Dim vGraph As Graphics
      Dim vPanelRect As Rectangle
      Dim vPanelInflatedRect As Rectangle
      Dim vNewSbdievent As StatusBarDrawItemEventArgs
      Dim vPanelBrush As SolidBrush

      If Me.m_VisualStyles Then
        MyBase.OnDrawItem(sbdievent)

        Exit Sub
      End If

      vGraph = Me.CreateGraphics()
      Try
        vPanelRect = Me.GetPanelClientRectangle(sbdievent.Panel)

        If Not vGraph Is Nothing Then
          vPanelBrush = New SolidBrush(Me.m_PanelBackColor)
          vGraph.FillRectangle(vPanelBrush, vPanelRect)
          vPanelBrush.Dispose()
          If Not (Me.m_PanelBorderStyle = StatusBarPanelBorderStyle.None) Then
            vPanelInflatedRect = Rectangle.Inflate(vPanelRect, 1, 1)
            ControlPaint.DrawBorder3D(vGraph, vPanelInflatedRect, Border3DStyle.SunkenOuter)
          End If
          vGraph.SetClip(vPanelRect)
          vNewSbdievent = New StatusBarDrawItemEventArgs(vGraph, _
                      sbdievent.Font, _
                      vPanelRect, _
                      sbdievent.Index, _
                      sbdievent.State, _
                      sbdievent.Panel)
          sbdievent = vNewSbdievent
        End If

        ' The Finally block disposes the Graphics once the base call returns, so DrawItem handlers
        ' must not keep sbdievent.Graphics.
        MyBase.OnDrawItem(sbdievent)
      Finally
        If Not vGraph Is Nothing Then
          vGraph.Dispose()
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Messages are intercepted only while owner drawing or a visual-style gradient is active;
    ''' otherwise every message goes straight to the base.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
      Dim vGraph As Graphics

      If Me.m_PanelOwnerDraw Or (Me.m_VisualStyles And Me.m_GradientBackcolor) Then
        Select Case m.Msg
          ' The whole client area is drawn once through OnPaint with UserPaint and double
          ' buffering on. The styles are then restored, the control and its children are
          ' invalidated, and the message falls through to the base WndProc so the native control
          ' handles it too.
          Case &HF                      'WM_PAINT = 0x0F
            ' Setting DoubleBuffering for avoid flickering.
            Me.SetStyle(ControlStyles.DoubleBuffer, True)
            ' Disabling ControlPaint.
            Me.SetStyle(ControlStyles.UserPaint, True)
            ' Creating Graphics...
            vGraph = Graphics.FromHwnd(m.HWnd)
            ' ... drawing...
            Me.OnPaint(New PaintEventArgs(vGraph, _
                                 New Rectangle(0, 0, _
                                     Me.Width, _
                                     Me.Height)))
            ' ... and disposing.
            vGraph.Dispose()


            ' Reenable ControlPaint and DoubleBuffering.
            Me.SetStyle(ControlStyles.UserPaint, False)
            Me.SetStyle(ControlStyles.DoubleBuffer, False)
            Me.Invalidate(True)
          ' The base handles this message once while UserPaint and double buffering are set, then
          ' the method returns early and skips the final base call.
          Case &H14         'will be painted OnPaint event only
            ' Setting DoubleBuffering for avoid flickering.
            Me.SetStyle(ControlStyles.DoubleBuffer, True)
            ' Disabling ControlPaint.
            Me.SetStyle(ControlStyles.UserPaint, True)

            MyBase.WndProc(m)
            ' Reenable ControlPaint and DoubleBuffering.
            Me.SetStyle(ControlStyles.UserPaint, False)
            Me.SetStyle(ControlStyles.DoubleBuffer, False)
            Exit Sub
          ' Nothing changes here; the message falls through to the base call.
          Case &H87
          Case &H413
            ' LParam is cleared before the message reaches the base.
            m.LParam = IntPtr.Zero
        End Select
      End If
      MyBase.WndProc(m)
    End Sub

#End Region

  End Class

End Namespace
