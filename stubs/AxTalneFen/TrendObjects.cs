// Stand-in for the trend viewer ActiveX (AxTalneFen, the wrapper of TalneFen's DtmTrendViewer31),
// written from the project's calls: the objects behind 033's interop interfaces that the control
// hands out (curves with their data, X and Y scales with range and position, the ruler, line and
// fill styles). They keep what is set on them and ask the control to repaint.

using System;
using System.Collections.Generic;
using System.Globalization;

using TalneFen;

namespace AxTalneFen
{
    /// <summary>
    /// Full (Min/Max), data (DataMin/DataMax) and shown (ActualMin/ActualMax) range of a scale.
    /// </summary>
    internal sealed class TrendRange : TVRange
    {
        private readonly AxDtmTrendViewer31 m_Owner;
        private double m_Min = 0.0;
        private double m_Max = 100.0;
        private double m_DataMin = 0.0;
        private double m_DataMax = 100.0;
        private double m_ActualMin = 0.0;
        private double m_ActualMax = 100.0;

        internal TrendRange(AxDtmTrendViewer31 aOwner)
        {
            m_Owner = aOwner;
        }

        public double Min
        {
            get { return m_Min; }
            set { m_Min = value; m_Owner.RequestPaint(); }
        }
        public double Max
        {
            get { return m_Max; }
            set { m_Max = value; m_Owner.RequestPaint(); }
        }
        public double DataMin
        {
            get { return m_DataMin; }
            set { m_DataMin = value; m_Owner.RequestPaint(); }
        }
        public double DataMax
        {
            get { return m_DataMax; }
            set { m_DataMax = value; m_Owner.RequestPaint(); }
        }
        public double ActualMin
        {
            get { return m_ActualMin; }
            set { m_ActualMin = value; m_Owner.RequestPaint(); }
        }
        public double ActualMax
        {
            get { return m_ActualMax; }
            set { m_ActualMax = value; m_Owner.RequestPaint(); }
        }
    }

    /// <summary>
    /// Place of a scale: group (enumScaleGroup: top, bottom, left, right), column, row and size.
    /// </summary>
    internal sealed class TrendPosition : TVPosition
    {
        private readonly AxDtmTrendViewer31 m_Owner;
        private short m_Group;
        private short m_Col;
        private short m_Row;
        private double m_Size = 100.0;

        internal TrendPosition(AxDtmTrendViewer31 aOwner, short aGroup, short aCol)
        {
            m_Owner = aOwner;
            m_Group = aGroup;
            m_Col = aCol;
        }

        public void SetPosition(short group, short col, short row, double size)
        {
            m_Group = group;
            m_Col = col;
            m_Row = row;
            m_Size = size;
            m_Owner.RequestPaint();
        }

        public short group { get { return m_Group; } }
        public short col { get { return m_Col; } }
        public short row { get { return m_Row; } }
        public double size { get { return m_Size; } }
    }

    /// <summary>
    /// What X and Y scales share: state, range, position and the mapping between values and
    /// pixels of the trend window.
    /// </summary>
    internal abstract class TrendScale
    {
        private const short TYPE_TIME = 1;      // enumScaleTypes.stTime
        private const short TYPE_DEGREE = 2;    // enumScaleTypes.stDegree

        protected readonly AxDtmTrendViewer31 m_Owner;
        private readonly short m_Index;
        private readonly TrendRange m_Range;
        private readonly TrendPosition m_Position;
        private int m_Enabled;
        private int m_Visible;
        private uint m_ForeColor = 0;
        private string m_Text = string.Empty;
        private short m_Type;

        protected TrendScale(AxDtmTrendViewer31 aOwner, short aIndex, short aGroup, bool aShown, short aType)
        {
            m_Owner = aOwner;
            m_Index = aIndex;
            m_Range = new TrendRange(aOwner);
            m_Position = new TrendPosition(aOwner, aGroup, aIndex);
            m_Enabled = aShown ? 1 : 0;
            m_Visible = aShown ? 1 : 0;
            m_Type = aType;
        }

        internal abstract bool IsXScale { get; }
        internal short ScaleIndex { get { return m_Index; } }
        internal TrendRange ScaleRange { get { return m_Range; } }
        internal TrendPosition ScalePosition { get { return m_Position; } }
        internal bool Shown { get { return m_Enabled != 0 && m_Visible != 0; } }
        internal bool Horizontal { get { return m_Owner.IsHorizontal(this); } }

        public int Enabled
        {
            get { return m_Enabled; }
            set { m_Enabled = value; m_Owner.RequestPaint(); }
        }
        public int Visible
        {
            get { return m_Visible; }
            set { m_Visible = value; m_Owner.RequestPaint(); }
        }
        public uint ForeColor
        {
            get { return m_ForeColor; }
            set { m_ForeColor = value; m_Owner.RequestPaint(); }
        }
        public string Text
        {
            get { return m_Text; }
            set { m_Text = value ?? string.Empty; m_Owner.RequestPaint(); }
        }
        public short Type
        {
            get { return m_Type; }
            set { m_Type = value; m_Owner.RequestPaint(); }
        }
        public object Position { get { return m_Position; } }
        public object Range { get { return m_Range; } }

        /// <summary>
        /// Pixel of a value along the scale's axis (x for a horizontal axis, y for a vertical one).
        /// </summary>
        internal double ToPixel(double aValue)
        {
            System.Drawing.Rectangle aWindow = m_Owner.TrendWindow;
            double dSpan = m_Range.ActualMax - m_Range.ActualMin;
            if (dSpan == 0.0)
                dSpan = 1.0;
            double dFraction = (aValue - m_Range.ActualMin) / dSpan;
            if (Horizontal)
                return aWindow.Left + dFraction * aWindow.Width;
            return aWindow.Bottom - dFraction * aWindow.Height;
        }

        /// <summary>
        /// Value of the scale at a point of the control.
        /// </summary>
        internal double ValueAt(int x, int y)
        {
            System.Drawing.Rectangle aWindow = m_Owner.TrendWindow;
            double dFraction;
            if (Horizontal)
                dFraction = (x - aWindow.Left) / (double)Math.Max(1, aWindow.Width);
            else
                dFraction = (aWindow.Bottom - y) / (double)Math.Max(1, aWindow.Height);
            return m_Range.ActualMin + dFraction * (m_Range.ActualMax - m_Range.ActualMin);
        }

        public int CalculatePoint(double value, ref object pX, ref object pY)
        {
            System.Drawing.Rectangle aWindow = m_Owner.TrendWindow;
            int nPixel = (int)Math.Round(ToPixel(value));
            if (Horizontal)
            {
                pX = nPixel;
                pY = aWindow.Bottom;
            }
            else
            {
                pX = aWindow.Left;
                pY = nPixel;
            }
            return 1;
        }

        public int CalculateValue(int x, int y, ref object pValue)
        {
            pValue = ValueAt(x, y);
            return 1;
        }

        public string FormatDataString(double vValue)
        {
            if (m_Type == TYPE_TIME && vValue > -657435.0 && vValue < 2958466.0)
                return DateTime.FromOADate(vValue).ToLocalTime().ToLongTimeString();
            if (m_Type == TYPE_DEGREE)
                return vValue.ToString("G5", CultureInfo.CurrentCulture) + "\u00B0";
            return vValue.ToString("G5", CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Fits the shown range to the data of the curves on this scale.
        /// </summary>
        public void Capture()
        {
            m_Owner.CaptureScale(this, null);
        }
    }

    internal sealed class TrendXScale : TrendScale, TVXScale
    {
        private int m_FollowMode;
        private int m_FollowModeButton;
        private int m_Shared;

        internal TrendXScale(AxDtmTrendViewer31 aOwner, short aIndex, short aGroup, bool aShown)
            : base(aOwner, aIndex, aGroup, aShown, 1)
        {
        }

        internal override bool IsXScale { get { return true; } }

        /// <summary>
        /// Not 0: the shown range moves along with the newest X value.
        /// </summary>
        public int FollowMode
        {
            get { return m_FollowMode; }
            set { m_FollowMode = value; m_Owner.RequestPaint(); }
        }
        public int FollowModeButton
        {
            get { return m_FollowModeButton; }
            set { m_FollowModeButton = value; m_Owner.RequestPaint(); }
        }
        /// <summary>
        /// Not 0: the curves on this scale share the X data of its first curve.
        /// </summary>
        public int Shared
        {
            get { return m_Shared; }
            set { m_Shared = value; m_Owner.RequestPaint(); }
        }

        internal void Follow(double aNewestX)
        {
            if (m_FollowMode == 0 || aNewestX <= ScaleRange.ActualMax)
                return;
            double dSpan = ScaleRange.ActualMax - ScaleRange.ActualMin;
            ScaleRange.ActualMax = aNewestX;
            ScaleRange.ActualMin = aNewestX - dSpan;
        }
    }

    internal sealed class TrendYScale : TrendScale, TVYScale
    {
        internal TrendYScale(AxDtmTrendViewer31 aOwner, short aIndex, short aGroup, bool aShown)
            : base(aOwner, aIndex, aGroup, aShown, 0)
        {
        }

        internal override bool IsXScale { get { return false; } }

        public int index { get { return ScaleIndex; } }
    }

    internal sealed class TrendLineStyle : TVLineStyle
    {
        private readonly AxDtmTrendViewer31 m_Owner;
        private uint m_Color;
        private short m_Width = 1;

        internal TrendLineStyle(AxDtmTrendViewer31 aOwner, uint aColor)
        {
            m_Owner = aOwner;
            m_Color = aColor;
        }

        public uint Color
        {
            get { return m_Color; }
            set { m_Color = value; m_Owner.RequestPaint(); }
        }
        public short width
        {
            get { return m_Width; }
            set { m_Width = value; m_Owner.RequestPaint(); }
        }
    }

    internal sealed class TrendFillStyle : TVFillStyle
    {
        private readonly AxDtmTrendViewer31 m_Owner;
        private uint m_Color;

        internal TrendFillStyle(AxDtmTrendViewer31 aOwner, uint aColor)
        {
            m_Owner = aOwner;
            m_Color = aColor;
        }

        public uint Color
        {
            get { return m_Color; }
            set { m_Color = value; m_Owner.RequestPaint(); }
        }
    }

    /// <summary>
    /// The points of a curve: X values, raw Y values with their status, and the gain and offset
    /// that turn a raw Y value into the value shown.
    /// </summary>
    internal sealed class TrendData : TVData
    {
        private readonly TrendCurve m_Curve;
        private readonly object m_Lock = new object();
        private readonly List<double> m_X = new List<double>();
        private readonly List<double> m_Y = new List<double>();
        private readonly List<int> m_Status = new List<int>();
        private double m_YGain = 1.0;
        private double m_YOffset = 0.0;

        internal TrendData(TrendCurve aCurve)
        {
            m_Curve = aCurve;
        }

        /// <summary>
        /// The data whose X values the curve shows (its own, or the first curve's on a shared X scale).
        /// </summary>
        private TrendData XSource { get { return m_Curve.XSource; } }

        private static double[] ToDoubles(object aValues, int aCount)
        {
            Array aArray = aValues as Array;
            if (aArray == null)
                return new double[0];
            int n = Math.Max(0, Math.Min(aCount, aArray.Length));
            double[] dValues = new double[n];
            int i = 0;
            foreach (object aValue in aArray)
            {
                if (i >= n)
                    break;
                dValues[i++] = Convert.ToDouble(aValue, CultureInfo.InvariantCulture);
            }
            return dValues;
        }

        private static int[] ToStatus(object aValues, bool bUse, int aCount)
        {
            int[] iStatus = new int[aCount];
            Array aArray = aValues as Array;
            if (!bUse || aArray == null)
                return iStatus;
            int i = 0;
            foreach (object aValue in aArray)
            {
                if (i >= aCount)
                    break;
                iStatus[i++] = Convert.ToInt32(aValue, CultureInfo.InvariantCulture);
            }
            return iStatus;
        }

        private static void Replace<T>(List<T> aList, int aStart, T[] aValues)
        {
            if (aStart < 0 || aStart > aList.Count)
                throw new ArgumentOutOfRangeException("start");
            for (int i = 0; i < aValues.Length; i++)
            {
                if (aStart + i < aList.Count)
                    aList[aStart + i] = aValues[i];
                else
                    aList.Add(aValues[i]);
            }
        }

        private void XAdded(double[] dValues)
        {
            if (dValues.Length > 0)
            {
                double dMax = dValues[0];
                foreach (double d in dValues)
                    dMax = Math.Max(dMax, d);
                m_Curve.ScaleX.Follow(dMax);
            }
            m_Curve.Owner.RequestPaint();
        }

        public int AddXData(ref object xValues, int dataCount)
        {
            double[] dValues = ToDoubles(xValues, dataCount);
            lock (m_Lock)
            {
                m_X.AddRange(dValues);
            }
            XAdded(dValues);
            return dValues.Length;
        }

        public int AddYData(ref object yValues, ref object status, int bAddStatus, int dataCount)
        {
            double[] dValues = ToDoubles(yValues, dataCount);
            int[] iStatus = ToStatus(status, bAddStatus != 0, dValues.Length);
            lock (m_Lock)
            {
                m_Y.AddRange(dValues);
                m_Status.AddRange(iStatus);
            }
            m_Curve.Owner.RequestPaint();
            return dValues.Length;
        }

        public int ReplaceXData(int start, ref object xValues, int dataCount)
        {
            double[] dValues = ToDoubles(xValues, dataCount);
            lock (m_Lock)
            {
                Replace(m_X, start, dValues);
            }
            XAdded(dValues);
            return dValues.Length;
        }

        public int ReplaceYData(int start, ref object yValues, ref object status, int bAddStatus, int dataCount)
        {
            double[] dValues = ToDoubles(yValues, dataCount);
            lock (m_Lock)
            {
                Replace(m_Y, start, dValues);
                int[] iStatus = ToStatus(status, bAddStatus != 0, dValues.Length);
                if (bAddStatus == 0)
                {
                    // replaced points keep their status
                    for (int i = 0; i < iStatus.Length && start + i < m_Status.Count; i++)
                        iStatus[i] = m_Status[start + i];
                }
                Replace(m_Status, start, iStatus);
            }
            m_Curve.Owner.RequestPaint();
            return dValues.Length;
        }

        public void DeleteData()
        {
            lock (m_Lock)
            {
                m_X.Clear();
                m_Y.Clear();
                m_Status.Clear();
            }
            m_Curve.Owner.RequestPaint();
        }

        /// <summary>
        /// Index of the first X value within tolerance of xValue (-1 if none); with a negative
        /// tolerance the index of the first X value not below xValue (the count if none).
        /// </summary>
        public int FindFirstXValue(double xValue, double tolerance)
        {
            TrendData aSource = XSource;
            lock (aSource.m_Lock)
            {
                for (int i = 0; i < aSource.m_X.Count; i++)
                {
                    if (tolerance < 0.0 ? aSource.m_X[i] >= xValue : Math.Abs(aSource.m_X[i] - xValue) <= tolerance)
                        return i;
                }
                return tolerance < 0.0 ? aSource.m_X.Count : -1;
            }
        }

        public int GetXDataCount()
        {
            TrendData aSource = XSource;
            lock (aSource.m_Lock)
            {
                return aSource.m_X.Count;
            }
        }

        public int GetYDataCount()
        {
            lock (m_Lock)
            {
                return m_Y.Count;
            }
        }

        public int GetXData(int start, ref object pXValues, int dataCount)
        {
            TrendData aSource = XSource;
            lock (aSource.m_Lock)
            {
                int n = Math.Min(dataCount, aSource.m_X.Count - start);
                if (start < 0 || n <= 0)
                {
                    pXValues = null;
                    return 0;
                }
                pXValues = aSource.m_X.GetRange(start, n).ToArray();
                return n;
            }
        }

        public int GetYData(int start, ref object pYValues, ref object pStatus, int bGetStatus, int dataCount)
        {
            lock (m_Lock)
            {
                int n = Math.Min(dataCount, m_Y.Count - start);
                if (start < 0 || n <= 0)
                {
                    pYValues = null;
                    return 0;
                }
                pYValues = m_Y.GetRange(start, n).ToArray();
                if (bGetStatus != 0)
                    pStatus = m_Status.GetRange(start, n).ToArray();
                return n;
            }
        }

        /// <summary>
        /// Status of the newest Y value.
        /// </summary>
        public int State
        {
            get
            {
                lock (m_Lock)
                {
                    return m_Status.Count > 0 ? m_Status[m_Status.Count - 1] : 0;
                }
            }
        }

        public double YGain
        {
            get { return m_YGain; }
            set { m_YGain = value; m_Curve.Owner.RequestPaint(); }
        }

        public double YOffset
        {
            get { return m_YOffset; }
            set { m_YOffset = value; m_Curve.Owner.RequestPaint(); }
        }

        /// <summary>
        /// Newest X value; setting it adds one X value.
        /// </summary>
        public double xValue
        {
            get
            {
                TrendData aSource = XSource;
                lock (aSource.m_Lock)
                {
                    return aSource.m_X.Count > 0 ? aSource.m_X[aSource.m_X.Count - 1] : 0.0;
                }
            }
            set
            {
                lock (m_Lock)
                {
                    m_X.Add(value);
                }
                XAdded(new double[] { value });
            }
        }

        /// <summary>
        /// Newest Y value as shown (gain and offset applied); setting it adds one raw Y value.
        /// </summary>
        public double yValue
        {
            get
            {
                lock (m_Lock)
                {
                    return m_Y.Count > 0 ? ShownY(m_Y[m_Y.Count - 1]) : 0.0;
                }
            }
            set
            {
                lock (m_Lock)
                {
                    m_Y.Add(value);
                    m_Status.Add(0);
                }
                m_Curve.Owner.RequestPaint();
            }
        }

        internal double ShownY(double aRawY)
        {
            return aRawY * m_YGain + m_YOffset;
        }

        /// <summary>
        /// The points as shown: X values (of the X source) and Y values with gain and offset.
        /// </summary>
        internal void GetPoints(out double[] aX, out double[] aY)
        {
            TrendData aSource = XSource;
            lock (aSource.m_Lock)
            {
                aX = aSource.m_X.ToArray();
            }
            lock (m_Lock)
            {
                aY = new double[m_Y.Count];
                for (int i = 0; i < aY.Length; i++)
                    aY[i] = ShownY(m_Y[i]);
            }
            if (aX.Length != aY.Length)
            {
                int n = Math.Min(aX.Length, aY.Length);
                Array.Resize(ref aX, n);
                Array.Resize(ref aY, n);
            }
        }
    }

    internal sealed class TrendCurve : TVCurve
    {
        private const int AUX_LINES = 2;

        private readonly AxDtmTrendViewer31 m_Owner;
        private readonly short m_Index;
        private readonly TrendData m_Data;
        private readonly TrendLineStyle m_LineStyle;
        private readonly TrendFillStyle m_FillStyle;
        private readonly double[] m_AuxValue = new double[AUX_LINES];
        private readonly int[] m_AuxVisible = new int[AUX_LINES];
        private TrendXScale m_XScale;
        private TrendYScale m_YScale;
        private int m_Enabled = 1;
        private int m_Visible = 1;
        private short m_FloodStyle;
        private double m_FloodYValue;
        private string m_Text = string.Empty;
        private short m_Type;

        internal TrendCurve(AxDtmTrendViewer31 aOwner, short aIndex, TrendXScale aXScale, TrendYScale aYScale, uint aColor)
        {
            m_Owner = aOwner;
            m_Index = aIndex;
            m_XScale = aXScale;
            m_YScale = aYScale;
            m_Data = new TrendData(this);
            m_LineStyle = new TrendLineStyle(aOwner, aColor);
            m_FillStyle = new TrendFillStyle(aOwner, aColor);
        }

        internal AxDtmTrendViewer31 Owner { get { return m_Owner; } }
        internal short CurveIndex { get { return m_Index; } }
        internal TrendXScale ScaleX { get { return m_XScale; } }
        internal TrendYScale ScaleY { get { return m_YScale; } }
        internal TrendData CurveData { get { return m_Data; } }
        internal TrendLineStyle CurveLineStyle { get { return m_LineStyle; } }
        internal TrendFillStyle CurveFillStyle { get { return m_FillStyle; } }
        internal bool Shown { get { return m_Visible != 0 && m_Enabled != 0; } }
        internal TrendData XSource { get { return m_Owner.XSourceOf(this); } }

        /// <summary>
        /// Fits the shown ranges of the curve's X and Y scale to its data.
        /// </summary>
        public void Capture()
        {
            m_Owner.CaptureScale(m_XScale, this);
            m_Owner.CaptureScale(m_YScale, this);
        }

        public TVData Data { get { return m_Data; } }
        public object FillStyle { get { return m_FillStyle; } }
        public object LineStyle { get { return m_LineStyle; } }

        public int Enabled
        {
            get { return m_Enabled; }
            set { m_Enabled = value; m_Owner.RequestPaint(); }
        }
        public int Visible
        {
            get { return m_Visible; }
            set { m_Visible = value; m_Owner.RequestPaint(); }
        }
        /// <summary>
        /// Not 0: the area between the curve and FloodYValue is filled.
        /// </summary>
        public short FloodStyle
        {
            get { return m_FloodStyle; }
            set { m_FloodStyle = value; m_Owner.RequestPaint(); }
        }
        public double FloodYValue
        {
            get { return m_FloodYValue; }
            set { m_FloodYValue = value; m_Owner.RequestPaint(); }
        }
        public string Text
        {
            get { return m_Text; }
            set { m_Text = value ?? string.Empty; m_Owner.RequestPaint(); }
        }
        /// <summary>
        /// enumCurveTypes: 0 linear, otherwise drawn in steps.
        /// </summary>
        public short Type
        {
            get { return m_Type; }
            set { m_Type = value; m_Owner.RequestPaint(); }
        }
        public object XScale
        {
            get { return m_XScale; }
            set { m_XScale = (TrendXScale)value; m_Owner.RequestPaint(); }
        }
        public object YScale
        {
            get { return m_YScale; }
            set { m_YScale = (TrendYScale)value; m_Owner.RequestPaint(); }
        }

        public double get_AuxValue(short index)
        {
            return m_AuxValue[index];
        }

        public void set_AuxValue(short index, double p1)
        {
            m_AuxValue[index] = p1;
            m_Owner.RequestPaint();
        }

        public int get_AuxVisible(short index)
        {
            return m_AuxVisible[index];
        }

        public void set_AuxVisible(short index, int p1)
        {
            m_AuxVisible[index] = p1;
            m_Owner.RequestPaint();
        }
    }

    /// <summary>
    /// The ruler: placed by a click in the trend window, vertical (ViewType 1) or, with Shift,
    /// horizontal (ViewType 2); it reads the value of any scale at its place.
    /// </summary>
    internal sealed class TrendRuler : TVRuler
    {
        internal const int VIEW_NONE = 0;       // enumRulerStyle.rsNoRuler
        internal const int VIEW_VERTICAL = 1;   // enumRulerStyle.rsVerticalRuler
        internal const int VIEW_HORIZONTAL = 2; // enumRulerStyle.rsHorizontalRuler

        private readonly AxDtmTrendViewer31 m_Owner;
        private int m_Visible;
        private int m_ViewType = VIEW_NONE;
        private double m_FractionX = 0.5;
        private double m_FractionY = 0.5;

        internal TrendRuler(AxDtmTrendViewer31 aOwner)
        {
            m_Owner = aOwner;
        }

        public int Visible
        {
            get { return m_Visible; }
            set { m_Visible = value; m_Owner.RequestPaint(); }
        }

        public int ViewType { get { return m_ViewType; } }

        internal bool Shown { get { return m_Visible != 0 && m_ViewType != VIEW_NONE; } }

        /// <summary>
        /// The ruler's point in the control (it keeps its place in the trend window on resizing).
        /// </summary>
        internal System.Drawing.Point Point
        {
            get
            {
                System.Drawing.Rectangle aWindow = m_Owner.TrendWindow;
                return new System.Drawing.Point(aWindow.Left + (int)Math.Round(m_FractionX * aWindow.Width),
                                                aWindow.Top + (int)Math.Round(m_FractionY * aWindow.Height));
            }
        }

        internal void Place(System.Drawing.Point aPoint, int aViewType)
        {
            System.Drawing.Rectangle aWindow = m_Owner.TrendWindow;
            m_FractionX = (aPoint.X - aWindow.Left) / (double)Math.Max(1, aWindow.Width);
            m_FractionY = (aPoint.Y - aWindow.Top) / (double)Math.Max(1, aWindow.Height);
            m_ViewType = aViewType;
            m_Owner.RequestPaint();
        }

        /// <summary>
        /// Pixel position of the ruler; 0 and -1, -1 while it is hidden or not placed.
        /// </summary>
        public int GetPosition(ref object pX, ref object pY)
        {
            if (!Shown)
            {
                pX = -1;
                pY = -1;
                return 0;
            }
            System.Drawing.Point aPoint = Point;
            pX = aPoint.X;
            pY = aPoint.Y;
            return 1;
        }

        public double GetScValue(object scale, short index)
        {
            System.Drawing.Point aPoint = Point;
            return ((TrendScale)scale).ValueAt(aPoint.X, aPoint.Y);
        }
    }
}
