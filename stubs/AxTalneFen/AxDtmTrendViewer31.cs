// Stand-in for the trend viewer ActiveX (AxTalneFen.AxDtmTrendViewer31, the wrapper of TalneFen's
// DtmTrendViewer31), written from the project's calls. A plain Windows Forms control: it keeps
// curves with their points, X and Y scales with ranges and positions, and a ruler, and paints the
// scales and curves simply with GDI+. A click raises ClickEvent and, while the ruler is visible,
// places the ruler and raises RulerPosChanged; the other events belong to gestures of the real
// control (curve buttons, dragging scales and aux lines, zooming) that this stand-in does not offer.

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace AxTalneFen
{
    /// <summary>
    /// Builds a fixed set of two X scales, ten Y scales, ten curves and a ruler in the constructor
    /// and hands them out as plain objects. Each change of a property or margin, and each
    /// RequestPaint from a trend object, drops the cached layout and invalidates the control,
    /// marshalling to the UI thread when called from another thread. CurrentLayout computes the
    /// layout lazily with the label font and reuses it until a resize, a font change or
    /// RequestPaint clears it. That layout is the trend window plus one band per shown scale,
    /// stacked outward by column and then by index, with each direction's bands held to half the
    /// client size. OnPaint paints every band's axis, ticks, labels and text, then draws the shown
    /// curves, their aux lines and the ruler clipped to the trend window, and finally the window's
    /// border. With Rotated, sides and margins turn a quarter, so X scales stand left or right and
    /// Y scales top or bottom.
    /// </summary>
    public class AxDtmTrendViewer31 : Control, ISupportInitialize
    {
        // as many as TalneFen's enumCurves, enumYScales and enumXScales name
        private const short CURVE_COUNT = 10;
        private const short YSCALE_COUNT = 10;
        private const short XSCALE_COUNT = 2;

        // enumScaleGroup
        private const short GROUP_TOP = 0;
        private const short GROUP_BOTTOM = 1;
        private const short GROUP_LEFT = 2;
        private const short GROUP_RIGHT = 3;

        private const int TICK_COUNT = 5;
        private const int TICK_LENGTH = 4;
        private const float MAX_PIXEL = 100000f;

        private enum eSide { Top, Bottom, Left, Right }

        /// <summary>
        /// Trend window and scale bands, kept until something changes.
        /// </summary>
        private sealed class TrendLayout
        {
            internal Rectangle Window;
            internal Dictionary<TrendScale, Rectangle> Bands;
        }

        private static readonly Color[] CURVE_COLORS =
        {
            Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Magenta,
            Color.DarkCyan, Color.Brown, Color.Olive, Color.Purple, Color.Gray
        };

        private readonly TrendXScale[] m_XScales = new TrendXScale[XSCALE_COUNT];
        private readonly TrendYScale[] m_YScales = new TrendYScale[YSCALE_COUNT];
        private readonly TrendCurve[] m_Curves = new TrendCurve[CURVE_COUNT];
        private readonly TrendRuler m_Ruler;
        // enumMargins: left, top, right, bottom
        private readonly double[] m_MarginFactors = { 1.0, 1.0, 1.0, 1.0 };

        private Color m_CtlBackColor = SystemColors.Control;
        private Color m_CtlForeColor = SystemColors.ControlText;
        private Color m_TrendBackColor = Color.White;
        private Font m_CtlFont;
        private short m_CurveButtons;
        private short m_StripChartsStyle;
        private bool m_DataWindows;
        private bool m_DockingScales;
        private bool m_FixedFont = true;
        private bool m_HorizontalScText;
        private bool m_OverviewBars;
        private bool m_Rotated;
        private bool m_ScaleLegends;
        private int m_TrendAuxLineCount = 2;
        private double m_FontScaleFactor = 1.0;
        private double m_ScaleWidthFactor = 1.0;
        private TrendLayout m_Layout;
        private AxHost.State m_OcxState;
        private ContainerControl m_ContainingControl;

        public AxDtmTrendViewer31()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
                     ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);

            m_XScales[0] = new TrendXScale(this, 0, GROUP_BOTTOM, true);
            m_XScales[1] = new TrendXScale(this, 1, GROUP_TOP, false);
            for (short i = 0; i < YSCALE_COUNT; i++)
                m_YScales[i] = new TrendYScale(this, i, GROUP_LEFT, i == 0);
            for (short i = 0; i < CURVE_COUNT; i++)
                m_Curves[i] = new TrendCurve(this, i, m_XScales[0], m_YScales[i % YSCALE_COUNT],
                                             (uint)ColorTranslator.ToOle(CURVE_COLORS[i % CURVE_COLORS.Length]));
            m_Ruler = new TrendRuler(this);
        }

        #region Events

        public event EventHandler ClickEvent;
#pragma warning disable CS0067 // raised by gestures of the real control only (see the top)
        public event _DDtmTrendViewer31Events_CurveAuxChangedEventHandler CurveAuxChanged;
        public event _DDtmTrendViewer31Events_CurveChangedEventHandler CurveChanged;
        public event _DDtmTrendViewer31Events_RulerPosChangedEventHandler RulerPosChanged;
        public event _DDtmTrendViewer31Events_YScActualRangeChangingEventHandler YScActualRangeChanging;
        public event _DDtmTrendViewer31Events_YScalePosChangedEventHandler YScalePosChanged;
#pragma warning restore CS0067

        #endregion

        #region Properties

        /// <summary>
        /// AxHost applies a state set here to the hosted ActiveX control; this stub only stores the
        /// value and reads it nowhere.
        /// </summary>
        public AxHost.State OcxState
        {
            get { return m_OcxState; }
            set { m_OcxState = value; }
        }

        /// <summary>
        /// AxHost's getter looks up the containing control itself when none was set; this stub
        /// returns only what was assigned, so null until then.
        /// </summary>
        public ContainerControl ContainingControl
        {
            get { return m_ContainingControl; }
            set { m_ContainingControl = value; }
        }

        public Color CtlBackColor
        {
            get { return m_CtlBackColor; }
            set { m_CtlBackColor = value; RequestPaint(); }
        }

        public Color CtlForeColor
        {
            get { return m_CtlForeColor; }
            set { m_CtlForeColor = value; RequestPaint(); }
        }

        public Color TrendBackColor
        {
            get { return m_TrendBackColor; }
            set { m_TrendBackColor = value; RequestPaint(); }
        }

        public Font CtlFont
        {
            get { return m_CtlFont ?? Font; }
            set { m_CtlFont = value; RequestPaint(); }
        }

        public short CurveButtons
        {
            get { return m_CurveButtons; }
            set { m_CurveButtons = value; RequestPaint(); }
        }

        public short Curves
        {
            get { return CURVE_COUNT; }
        }

        public short YScales
        {
            get { return YSCALE_COUNT; }
        }

        public short StripChartsStyle
        {
            get { return m_StripChartsStyle; }
            set { m_StripChartsStyle = value; RequestPaint(); }
        }

        public bool DataWindows
        {
            get { return m_DataWindows; }
            set { m_DataWindows = value; RequestPaint(); }
        }

        public bool DockingScales
        {
            get { return m_DockingScales; }
            set { m_DockingScales = value; RequestPaint(); }
        }

        /// <summary>
        /// true: the scales are labelled in CtlFont; false: in CtlFont scaled by FontScaleFactor.
        /// </summary>
        public bool FixedFont
        {
            get { return m_FixedFont; }
            set { m_FixedFont = value; RequestPaint(); }
        }

        /// <summary>
        /// true: the texts of vertical scales are written horizontally.
        /// </summary>
        public bool HorizontalScText
        {
            get { return m_HorizontalScText; }
            set { m_HorizontalScText = value; RequestPaint(); }
        }

        public bool OverviewBars
        {
            get { return m_OverviewBars; }
            set { m_OverviewBars = value; RequestPaint(); }
        }

        /// <summary>
        /// true: the X axis runs vertically and the Y axes horizontally.
        /// </summary>
        public bool Rotated
        {
            get { return m_Rotated; }
            set { m_Rotated = value; RequestPaint(); }
        }

        public bool ScaleLegends
        {
            get { return m_ScaleLegends; }
            set { m_ScaleLegends = value; RequestPaint(); }
        }

        /// <summary>
        /// How many auxiliary lines of each curve are drawn.
        /// </summary>
        public int TrendAuxLineCount
        {
            get { return m_TrendAuxLineCount; }
            set { m_TrendAuxLineCount = value; RequestPaint(); }
        }

        public double FontScaleFactor
        {
            get { return m_FontScaleFactor; }
            set { m_FontScaleFactor = value; RequestPaint(); }
        }

        /// <summary>
        /// Width of the scale bands, in multiples of the standard width.
        /// </summary>
        public double ScaleWidthFactor
        {
            get { return m_ScaleWidthFactor; }
            set { m_ScaleWidthFactor = value; RequestPaint(); }
        }

        public object Ruler
        {
            get { return m_Ruler; }
        }

        #endregion

        #region Methods

        public object get_XScale(short index)
        {
            return m_XScales[index];
        }

        public object get_YScale(short index)
        {
            return m_YScales[index];
        }

        public object get_Curve(short index)
        {
            return m_Curves[index];
        }

        /// <summary>
        /// Margin (enumMargins) around the trend, in multiples of the label font's height.
        /// </summary>
        public void set_MarginFactor(short margin, double p1)
        {
            m_MarginFactors[margin] = p1;
            RequestPaint();
        }

        /// <summary>
        /// Both are empty in this stub, unlike AxHost, whose EndInit creates the hosted control
        /// once a parent is present; here the scales, curves and ruler already exist after the
        /// constructor.
        /// </summary>
        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        #endregion

        #region Model helpers for the trend objects

        /// <summary>
        /// Repaints; callable from any thread.
        /// </summary>
        internal void RequestPaint()
        {
            m_Layout = null;
            if (!IsHandleCreated || IsDisposed)
                return;
            if (InvokeRequired)
                BeginInvoke(new MethodInvoker(Invalidate));
            else
                Invalidate();
        }

        internal bool IsHorizontal(TrendScale aScale)
        {
            eSide aSide = SideOf(aScale);
            return aSide == eSide.Top || aSide == eSide.Bottom;
        }

        /// <summary>
        /// The data whose X values a curve shows: on a shared X scale those of the scale's first curve.
        /// </summary>
        internal TrendData XSourceOf(TrendCurve aCurve)
        {
            if (aCurve.ScaleX.Shared != 0)
            {
                foreach (TrendCurve aOther in m_Curves)
                {
                    if (aOther.ScaleX == aCurve.ScaleX)
                        return aOther.CurveData;
                }
            }
            return aCurve.CurveData;
        }

        /// <summary>
        /// Sets the shown range of a scale to the span of the data of one curve or, without a curve,
        /// of the shown curves on the scale; a range without span stays.
        /// </summary>
        internal void CaptureScale(TrendScale aScale, TrendCurve aOnlyCurve)
        {
            double dMin = double.MaxValue;
            double dMax = double.MinValue;
            foreach (TrendCurve aCurve in m_Curves)
            {
                if (aOnlyCurve != null ? aCurve != aOnlyCurve : !aCurve.Shown)
                    continue;
                if (aCurve.ScaleX != aScale && aCurve.ScaleY != aScale)
                    continue;
                double[] dX, dY;
                aCurve.CurveData.GetPoints(out dX, out dY);
                foreach (double d in aScale.IsXScale ? dX : dY)
                {
                    dMin = Math.Min(dMin, d);
                    dMax = Math.Max(dMax, d);
                }
            }
            if (dMax > dMin)
            {
                aScale.ScaleRange.ActualMin = dMin;
                aScale.ScaleRange.ActualMax = dMax;
            }
        }

        /// <summary>
        /// The area in which the curves are drawn.
        /// </summary>
        internal Rectangle TrendWindow
        {
            get { return CurrentLayout().Window; }
        }

        #endregion

        #region Layout

        private TrendLayout CurrentLayout()
        {
            TrendLayout aLayout = m_Layout;
            if (aLayout == null)
            {
                aLayout = new TrendLayout();
                using (Font aFont = CreateLabelFont())
                {
                    aLayout.Window = ComputeLayout(aFont, out aLayout.Bands);
                }
                m_Layout = aLayout;
            }
            return aLayout;
        }

        protected override void OnResize(EventArgs e)
        {
            m_Layout = null;
            base.OnResize(e);
        }

        protected override void OnFontChanged(EventArgs e)
        {
            m_Layout = null;
            base.OnFontChanged(e);
        }

        private Font CreateLabelFont()
        {
            Font aFont = CtlFont;
            float fSize = m_FixedFont ? aFont.Size : (float)(aFont.Size * m_FontScaleFactor);
            return new Font(aFont.FontFamily, Math.Max(1f, fSize), aFont.Style, aFont.Unit);
        }

        private eSide SideOf(TrendScale aScale)
        {
            short nGroup = aScale.ScalePosition.group;
            eSide aSide;
            if (aScale.IsXScale)
                aSide = nGroup == GROUP_TOP ? eSide.Top : eSide.Bottom;
            else
                aSide = nGroup == GROUP_RIGHT ? eSide.Right : eSide.Left;
            if (m_Rotated)
            {
                switch (aSide)
                {
                    case eSide.Top: aSide = eSide.Left; break;
                    case eSide.Bottom: aSide = eSide.Right; break;
                    case eSide.Left: aSide = eSide.Bottom; break;
                    default: aSide = eSide.Top; break;
                }
            }
            return aSide;
        }

        private IEnumerable<TrendScale> AllScales()
        {
            foreach (TrendXScale aScale in m_XScales)
                yield return aScale;
            foreach (TrendYScale aScale in m_YScales)
                yield return aScale;
        }

        /// <summary>
        /// Trend window and the band of each shown scale: bands lie side by side outward from the
        /// trend window, ordered by column.
        /// </summary>
        private Rectangle ComputeLayout(Font aFont, out Dictionary<TrendScale, Rectangle> aBands)
        {
            int nFontHeight = aFont.Height;
            int nBandHeight = Math.Max(1, (int)(m_ScaleWidthFactor * (nFontHeight * 2 + TICK_LENGTH)));
            int nBandWidth = Math.Max(1, (int)(m_ScaleWidthFactor * nFontHeight * 4));

            List<TrendScale>[] aBySide = new List<TrendScale>[4];
            for (int i = 0; i < aBySide.Length; i++)
                aBySide[i] = new List<TrendScale>();
            foreach (TrendScale aScale in AllScales())
            {
                if (aScale.Shown)
                    aBySide[(int)SideOf(aScale)].Add(aScale);
            }
            foreach (List<TrendScale> aList in aBySide)
                aList.Sort(delegate(TrendScale a, TrendScale b)
                {
                    int nCompare = a.ScalePosition.col.CompareTo(b.ScalePosition.col);
                    return nCompare != 0 ? nCompare : a.ScaleIndex.CompareTo(b.ScaleIndex);
                });

            // the bands of each direction take at most half of the control
            Rectangle aClient = ClientRectangle;
            int nVerticalBands = aBySide[(int)eSide.Left].Count + aBySide[(int)eSide.Right].Count;
            int nHorizontalBands = aBySide[(int)eSide.Top].Count + aBySide[(int)eSide.Bottom].Count;
            if (nVerticalBands > 0)
                nBandWidth = Math.Max(1, Math.Min(nBandWidth, aClient.Width / 2 / nVerticalBands));
            if (nHorizontalBands > 0)
                nBandHeight = Math.Max(1, Math.Min(nBandHeight, aClient.Height / 2 / nHorizontalBands));

            // the margins turn with the picture
            double[] dMargins = m_Rotated
                ? new double[] { m_MarginFactors[1], m_MarginFactors[2], m_MarginFactors[3], m_MarginFactors[0] }
                : m_MarginFactors;
            int nLeft = (int)(dMargins[0] * nFontHeight) + aBySide[(int)eSide.Left].Count * nBandWidth;
            int nTop = (int)(dMargins[1] * nFontHeight) + aBySide[(int)eSide.Top].Count * nBandHeight;
            int nRight = (int)(dMargins[2] * nFontHeight) + aBySide[(int)eSide.Right].Count * nBandWidth;
            int nBottom = (int)(dMargins[3] * nFontHeight) + aBySide[(int)eSide.Bottom].Count * nBandHeight;
            Rectangle aWindow = Rectangle.FromLTRB(aClient.Left + nLeft, aClient.Top + nTop,
                                                   Math.Max(aClient.Left + nLeft + 1, aClient.Right - nRight),
                                                   Math.Max(aClient.Top + nTop + 1, aClient.Bottom - nBottom));

            aBands = new Dictionary<TrendScale, Rectangle>();
            for (int i = 0; i < aBySide[(int)eSide.Top].Count; i++)
                aBands[aBySide[(int)eSide.Top][i]] = new Rectangle(aWindow.Left, aWindow.Top - (i + 1) * nBandHeight, aWindow.Width, nBandHeight);
            for (int i = 0; i < aBySide[(int)eSide.Bottom].Count; i++)
                aBands[aBySide[(int)eSide.Bottom][i]] = new Rectangle(aWindow.Left, aWindow.Bottom + i * nBandHeight, aWindow.Width, nBandHeight);
            for (int i = 0; i < aBySide[(int)eSide.Left].Count; i++)
                aBands[aBySide[(int)eSide.Left][i]] = new Rectangle(aWindow.Left - (i + 1) * nBandWidth, aWindow.Top, nBandWidth, aWindow.Height);
            for (int i = 0; i < aBySide[(int)eSide.Right].Count; i++)
                aBands[aBySide[(int)eSide.Right][i]] = new Rectangle(aWindow.Right + i * nBandWidth, aWindow.Top, nBandWidth, aWindow.Height);
            return aWindow;
        }

        #endregion

        #region Painting

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.Clear(m_CtlBackColor);
            using (Font aFont = CreateLabelFont())
            {
                TrendLayout aLayout = CurrentLayout();
                Rectangle aWindow = aLayout.Window;

                using (SolidBrush aBack = new SolidBrush(m_TrendBackColor))
                    g.FillRectangle(aBack, aWindow);

                foreach (KeyValuePair<TrendScale, Rectangle> aBand in aLayout.Bands)
                    PaintScale(g, aFont, aBand.Key, aBand.Value);

                GraphicsState aState = g.Save();
                g.SetClip(aWindow);
                foreach (TrendCurve aCurve in m_Curves)
                {
                    if (aCurve.Shown)
                        PaintCurve(g, aWindow, aCurve);
                }
                if (m_Ruler.Shown)
                {
                    Point aPoint = m_Ruler.Point;
                    using (Pen aPen = new Pen(m_CtlForeColor == m_CtlBackColor ? SystemColors.Highlight : m_CtlForeColor))
                    {
                        if (m_Ruler.ViewType == TrendRuler.VIEW_VERTICAL)
                            g.DrawLine(aPen, aPoint.X, aWindow.Top, aPoint.X, aWindow.Bottom);
                        else
                            g.DrawLine(aPen, aWindow.Left, aPoint.Y, aWindow.Right, aPoint.Y);
                    }
                }
                g.Restore(aState);

                using (Pen aBorder = new Pen(m_CtlForeColor))
                    g.DrawRectangle(aBorder, aWindow.Left, aWindow.Top, aWindow.Width - 1, aWindow.Height - 1);
            }
            base.OnPaint(e);
        }

        private void PaintScale(Graphics g, Font aFont, TrendScale aScale, Rectangle aBand)
        {
            Color aColor = ColorTranslator.FromOle((int)aScale.ForeColor);
            eSide aSide = SideOf(aScale);
            TrendRange aRange = aScale.ScaleRange;
            using (Pen aPen = new Pen(aColor))
            using (SolidBrush aBrush = new SolidBrush(aColor))
            {
                // axis line on the edge next to the trend window
                switch (aSide)
                {
                    case eSide.Top: g.DrawLine(aPen, aBand.Left, aBand.Bottom - 1, aBand.Right, aBand.Bottom - 1); break;
                    case eSide.Bottom: g.DrawLine(aPen, aBand.Left, aBand.Top, aBand.Right, aBand.Top); break;
                    case eSide.Left: g.DrawLine(aPen, aBand.Right - 1, aBand.Top, aBand.Right - 1, aBand.Bottom); break;
                    default: g.DrawLine(aPen, aBand.Left, aBand.Top, aBand.Left, aBand.Bottom); break;
                }

                for (int i = 0; i <= TICK_COUNT; i++)
                {
                    double dValue = aRange.ActualMin + i * (aRange.ActualMax - aRange.ActualMin) / TICK_COUNT;
                    float fPixel = Clamp(aScale.ToPixel(dValue));
                    string strLabel = aScale.FormatDataString(dValue);
                    SizeF aSize = g.MeasureString(strLabel, aFont);
                    switch (aSide)
                    {
                        case eSide.Top:
                            g.DrawLine(aPen, fPixel, aBand.Bottom - 1, fPixel, aBand.Bottom - 1 - TICK_LENGTH);
                            g.DrawString(strLabel, aFont, aBrush, fPixel - aSize.Width / 2, aBand.Bottom - 1 - TICK_LENGTH - aSize.Height);
                            break;
                        case eSide.Bottom:
                            g.DrawLine(aPen, fPixel, aBand.Top, fPixel, aBand.Top + TICK_LENGTH);
                            g.DrawString(strLabel, aFont, aBrush, fPixel - aSize.Width / 2, aBand.Top + TICK_LENGTH);
                            break;
                        case eSide.Left:
                            g.DrawLine(aPen, aBand.Right - 1, fPixel, aBand.Right - 1 - TICK_LENGTH, fPixel);
                            g.DrawString(strLabel, aFont, aBrush, aBand.Right - 1 - TICK_LENGTH - aSize.Width, fPixel - aSize.Height / 2);
                            break;
                        default:
                            g.DrawLine(aPen, aBand.Left, fPixel, aBand.Left + TICK_LENGTH, fPixel);
                            g.DrawString(strLabel, aFont, aBrush, aBand.Left + TICK_LENGTH, fPixel - aSize.Height / 2);
                            break;
                    }
                }

                if (aScale.Text.Length > 0)
                {
                    // the scale's text: along a horizontal band on its far side; along a vertical
                    // band on its outer side, or above it with HorizontalScText
                    float fHeight = aFont.GetHeight(g);
                    using (StringFormat aFormat = new StringFormat())
                    {
                        aFormat.Alignment = StringAlignment.Center;
                        aFormat.Trimming = StringTrimming.EllipsisCharacter;
                        aFormat.FormatFlags = StringFormatFlags.NoWrap;
                        if ((aSide == eSide.Left || aSide == eSide.Right) && !m_HorizontalScText)
                        {
                            GraphicsState aState = g.Save();
                            float fX = aSide == eSide.Left ? aBand.Left : aBand.Right - fHeight;
                            g.TranslateTransform(fX, aBand.Bottom);
                            g.RotateTransform(-90f);
                            g.DrawString(aScale.Text, aFont, aBrush, new RectangleF(0, 0, aBand.Height, fHeight), aFormat);
                            g.Restore(aState);
                        }
                        else if (aSide == eSide.Left || aSide == eSide.Right)
                        {
                            // above the band
                            aFormat.Alignment = StringAlignment.Near;
                            g.DrawString(aScale.Text, aFont, aBrush, new RectangleF(aBand.Left, aBand.Top - fHeight, aBand.Width, fHeight), aFormat);
                        }
                        else
                        {
                            float fY = aSide == eSide.Bottom ? aBand.Bottom - fHeight : aBand.Top;
                            g.DrawString(aScale.Text, aFont, aBrush, new RectangleF(aBand.Left, fY, aBand.Width, fHeight), aFormat);
                        }
                    }
                }
            }
        }

        private static float Clamp(double aPixel)
        {
            if (double.IsNaN(aPixel))
                return 0f;
            return (float)Math.Max(-MAX_PIXEL, Math.Min(MAX_PIXEL, aPixel));
        }

        /// <summary>
        /// Point of a curve value: the X scale gives the coordinate along its axis, the Y scale the other.
        /// </summary>
        private static PointF MapPoint(Rectangle aWindow, TrendXScale aXScale, TrendYScale aYScale, double x, double y)
        {
            float fX = aWindow.Left + aWindow.Width / 2f;
            float fY = aWindow.Top + aWindow.Height / 2f;
            float fXPixel = Clamp(aXScale.ToPixel(x));
            float fYPixel = Clamp(aYScale.ToPixel(y));
            if (aXScale.Horizontal) fX = fXPixel; else fY = fXPixel;
            if (aYScale.Horizontal) fX = fYPixel; else fY = fYPixel;
            return new PointF(fX, fY);
        }

        private void PaintCurve(Graphics g, Rectangle aWindow, TrendCurve aCurve)
        {
            TrendXScale aXScale = aCurve.ScaleX;
            TrendYScale aYScale = aCurve.ScaleY;
            Color aLineColor = ColorTranslator.FromOle((int)aCurve.CurveLineStyle.Color);
            double[] dX, dY;
            aCurve.CurveData.GetPoints(out dX, out dY);

            if (dX.Length > 0)
            {
                List<PointF> aPoints = new List<PointF>();
                for (int i = 0; i < dX.Length; i++)
                {
                    // curve types other than linear are drawn in steps
                    if (aCurve.Type != 0 && i > 0)
                        aPoints.Add(MapPoint(aWindow, aXScale, aYScale, dX[i], dY[i - 1]));
                    aPoints.Add(MapPoint(aWindow, aXScale, aYScale, dX[i], dY[i]));
                }

                if (aCurve.FloodStyle != 0)
                {
                    List<PointF> aArea = new List<PointF>(aPoints);
                    aArea.Add(MapPoint(aWindow, aXScale, aYScale, dX[dX.Length - 1], aCurve.FloodYValue));
                    aArea.Add(MapPoint(aWindow, aXScale, aYScale, dX[0], aCurve.FloodYValue));
                    using (SolidBrush aFill = new SolidBrush(ColorTranslator.FromOle((int)aCurve.CurveFillStyle.Color)))
                        g.FillPolygon(aFill, aArea.ToArray());
                }

                using (Pen aPen = new Pen(aLineColor, Math.Max((short)1, aCurve.CurveLineStyle.width)))
                {
                    if (aPoints.Count > 1)
                        g.DrawLines(aPen, aPoints.ToArray());
                    else
                        g.DrawRectangle(aPen, aPoints[0].X - 1, aPoints[0].Y - 1, 2, 2);
                }
            }

            using (Pen aAuxPen = new Pen(aLineColor))
            {
                aAuxPen.DashStyle = DashStyle.Dash;
                for (short i = 0; i < Math.Min(m_TrendAuxLineCount, 2); i++)
                {
                    if (aCurve.get_AuxVisible(i) == 0)
                        continue;
                    float fPixel = Clamp(aYScale.ToPixel(aCurve.get_AuxValue(i)));
                    if (aYScale.Horizontal)
                        g.DrawLine(aAuxPen, fPixel, aWindow.Top, fPixel, aWindow.Bottom);
                    else
                        g.DrawLine(aAuxPen, aWindow.Left, fPixel, aWindow.Right, fPixel);
                }
            }
        }

        #endregion

        #region Mouse

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left || m_Ruler.Visible == 0 || !TrendWindow.Contains(e.Location))
                return;
            int nViewType = (ModifierKeys & Keys.Shift) != 0 ? TrendRuler.VIEW_HORIZONTAL : TrendRuler.VIEW_VERTICAL;
            m_Ruler.Place(e.Location, nViewType);
            if (RulerPosChanged != null)
                RulerPosChanged(this, new _DDtmTrendViewer31Events_RulerPosChangedEvent(m_Ruler));
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (ClickEvent != null)
                ClickEvent(this, e);
        }

        #endregion
    }
}
