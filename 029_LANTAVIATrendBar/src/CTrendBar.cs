/*
 * Wraps an ActiveX trend viewer control so that it draws one bar whose length shows a single
 * value. The abstract base holds the control and does the shared setup. That setup covers the X
 * and Y scales, the font and colors, and curve 0, which is two points at Y = 1 flooded down to Y =
 * 0. Each subclass is handed the control in its constructor. It runs InitGlobalTrend, then its own
 * InitTrend to place X scale 0 and, for left and right, rotate the view, and its ResizeTrend
 * stretches the control over the host UserControl. After setup, SetActualBarValue only rewrites
 * the X values of the two points, and the range properties all read and write X scale 0 directly
 * on the control.
 */
using System;

using System.Drawing;
using System.Windows.Forms;

using AxTalneFen;
using TalneFen;

namespace LANTAVIA.TrendBar
{
    /// <summary>
    /// Trend must be assigned before any property other than BarStartAtZero or the FontSize getter
    /// is used, since the others go straight to the control.
    /// </summary>
    public abstract class CTrendBar
    {
        /// <summary>
        /// Index 0 here serves both as the X scale index and as the curve index in SetBarColor and
        /// SetActualBarValue.
        /// </summary>
        protected const int DEFAULT_XSCALE = 0;

        //Some predefined ranges
        protected const int SCALE_MIN       = -500;
        protected const int SCALE_MAX       =  500;
        /// <summary>
        /// InitGlobalTrend sets the full and data range to SCALE_MIN..SCALE_MAX (-500..500) and
        /// these two as the actual range, -100..100.
        /// </summary>
        protected const int SCALE_ACTMIN    = -100;
        protected const int SCALE_ACTMAX    =  100;

        /// <summary>
        /// Applied to the field in the constructor and to the control in InitGlobalTrend.
        /// </summary>
        private const int FONT_SIZE = 9;

        private AxDtmTrendViewer31 m_Trend;
        private int m_FontSize;
        /// <summary>
        /// Chooses where the bar starts in SetActualBarValue: at 0 when true, at DataMinRange when
        /// false.
        /// </summary>
        private bool m_bBarStartAtZero = false;

        public AxDtmTrendViewer31 Trend
        {
            get { return m_Trend; }
            set { m_Trend = value; }
        }
        public double ScaleWithFactor
        {
            // Passes through to the control's ScaleWidthFactor, which CTrendBarLeft and
            // CTrendBarRight set to 1.5.
            get { return Trend.ScaleWidthFactor; }
            set { Trend.ScaleWidthFactor = value; }
        }
        public int FontSize
        {
            get { return m_FontSize; }
            set
            {
                // A value of zero or less is ignored, keeping the previous size and font; a valid
                // one also replaces the control font with Arial at that size and marks it fixed.
                if (value > 0)
                {
                    m_FontSize = value;

                    Font aFont = new Font("Arial", m_FontSize);

                    Trend.CtlFont = aFont;
                    Trend.FixedFont = true;
                }
            }
        }
        public bool BarStartAtZero
        {
            get { return m_bBarStartAtZero; }
            set { m_bBarStartAtZero = value; }
        }

        /// <summary>
        /// Scale fore color
        /// </summary>
        public Color ScaleForeColor
        {
            // Converts between Color and the control's uint OLE color through the int form
            // ColorTranslator uses.
            get { return ColorTranslator.FromOle((int)((TVXScale)Trend.get_XScale(DEFAULT_XSCALE)).ForeColor); }
            set { ((TVXScale)Trend.get_XScale(DEFAULT_XSCALE)).ForeColor = (uint)ColorTranslator.ToOle(value); }
        }
        /// <summary>
        /// Actual value display minimum range
        /// </summary>
        public double ActualMinRange
        {
            // Each range property fetches X scale 0's range through XScaleRange on every access,
            // so nothing is cached on this side.
            get { return XScaleRange(DEFAULT_XSCALE).ActualMin; }
            set { XScaleRange(DEFAULT_XSCALE).ActualMin = value; }
        }
        /// <summary>
        /// Actual value display maximum range
        /// </summary>
        public double ActualMaxRange
        {
            get { return XScaleRange(DEFAULT_XSCALE).ActualMax; }
            set { XScaleRange(DEFAULT_XSCALE).ActualMax = value; }
        }
        /// <summary>
        /// Data minimum range
        /// </summary>
        public double DataMinRange
        {
            get { return XScaleRange(DEFAULT_XSCALE).DataMin; }
            set { XScaleRange(DEFAULT_XSCALE).DataMin = value; }
        }
        /// <summary>
        /// Data maximum range
        /// </summary>
        public double DataMaxRange
        {
            get { return XScaleRange(DEFAULT_XSCALE).DataMax; }
            set { XScaleRange(DEFAULT_XSCALE).DataMax = value; }
        }
        /// <summary>
        /// Min range
        /// </summary>
        public double MinRange
        {
            get { return XScaleRange(DEFAULT_XSCALE).Min; }
            set { XScaleRange(DEFAULT_XSCALE).Min = value; }
        }
        /// <summary>
        /// Max range
        /// </summary>
        public double MaxRange
        {
            get { return XScaleRange(DEFAULT_XSCALE).Max; }
            set { XScaleRange(DEFAULT_XSCALE).Max = value; }
        }
        /// <summary>
        /// Floating textbox or fixed position of the textbox inside the control,
        /// automatically enable floating for textbox
        /// </summary>
        public bool DataWindow
        {
            get { return Trend.DataWindows; }
            set { Trend.DataWindows = value; }
        }

        /// <summary>
        /// Looks up the X scale by index and returns its Range cast to TVRange.
        /// </summary>
        private TVRange XScaleRange(short aScale)
        {
            TVXScale aXScale = (TVXScale)Trend.get_XScale(aScale);

            return (TVRange)aXScale.Range;
        }

        /// <summary>
        /// Each subclass fits the control to the host control's current size.
        /// </summary>
        abstract public void ResizeTrend(UserControl aForm);

        /// <summary>
        /// Sets only the field; the control font is applied later by InitGlobalTrend, once Trend is
        /// assigned.
        /// </summary>
        public CTrendBar()
        {
            m_FontSize = FONT_SIZE;
        }

        /// <summary>
        /// Needs Trend already set, because the FontSize setter and every line below use the
        /// control.
        /// </summary>
        protected void InitGlobalTrend()
        {
            Trend.OverviewBars = false;
            Trend.TrendAuxLineCount = 0;
            // Gives the control foreground and the trend area the same color as the control
            // background.
            Trend.CtlForeColor = Trend.CtlBackColor;
            Trend.TrendBackColor = Trend.CtlBackColor;

            FontSize = FONT_SIZE;

            ((TVRuler)Trend.Ruler).Visible = 0;
            Trend.ScaleLegends = false;
            Trend.Rotated = false;

            TVXScale aAxisScale;

            //disable second x scale
            aAxisScale = (TVXScale)Trend.get_XScale(1);
            aAxisScale.Enabled = 0;
            aAxisScale.Visible = 0;

            //prepare first actual X scale
            aAxisScale = (TVXScale)Trend.get_XScale(0);

            aAxisScale.Enabled = 1;
            aAxisScale.Visible = 1;

            //numeric X-scale
            aAxisScale.Type = (short)0; 

            //-500 .. 500 - full range bar
            TVRange aRange = (TVRange)aAxisScale.Range;

            MinRange = SCALE_MIN;
            MaxRange = SCALE_MAX;

            DataMinRange = SCALE_MIN;
            DataMaxRange = SCALE_MAX;

            ActualMinRange = SCALE_ACTMIN;
            ActualMaxRange = SCALE_ACTMAX;

            //disable left and right y scale
            for (short nScaleIndex = 0; nScaleIndex < Trend.YScales; nScaleIndex++)
            {
                TVYScale aY = (TVYScale)Trend.get_YScale(nScaleIndex);
                aY.Enabled = 0;
            }            

            //prepare first Y scale, 0 .. 1
            TVYScale aAxisScaleY = (TVYScale)Trend.get_YScale(0);

            aAxisScaleY.Type = (short)0; 

            TVRange aRangeY = (TVRange)aAxisScaleY.Range;

            // With Y limited to 0..1, the curve points placed at Y = 1.0 reach the top of the
            // range.
            aRangeY.Min       = 0.0;
            aRangeY.Max       = 1.0;
            aRangeY.DataMin   = 0.0;
            aRangeY.DataMax   = 1.0;
            aRangeY.ActualMin = 0.0;
            aRangeY.ActualMax = 1.0;            

            //eliminate picture margin
            Trend.set_MarginFactor(1, 0.00);
            Trend.set_MarginFactor(3, 0.00);

            Trend.HorizontalScText = true;

            TVCurve aCurve;
            TVData aData;

            //replace data for individual curve
            aCurve = (TVCurve)Trend.get_Curve(0);
            aData  = (TVData)aCurve.Data;

            // Ties the curve to X scale 0, so its X values are read against the -500..500 range
            // set above.
            aCurve.XScale = (object)aAxisScale;

            object aXData;
            object aYData;
            Object aPenIndex;

            double[] dXData = new double[2];
            double[] dYData = new double[2];
            int[] iPenIndex = new int[2];

            // Both points start at SCALE_MIN, so the bar initially has zero length.
            dXData[0] = SCALE_MIN; dYData[0] = 1.0; iPenIndex[0] = 0;
            dXData[1] = SCALE_MIN; dYData[1] = 1.0; iPenIndex[0] = 0;

            aXData = (object)dXData;
            aYData = (object)dYData;
            aPenIndex = (object)iPenIndex;

            // Creates the two points that SetActualBarValue later replaces from index 0, so this
            // must run before any value is set.
            aData.AddYData(ref aYData, ref aPenIndex, 0, 2);                
            aData.AddXData(ref aXData, 2);
            
            aCurve.FloodStyle = (short)1; //Bottom
            // Flooding from the line at Y = 1 down to 0 fills the whole height, which turns the
            // two points into a solid bar.
            aCurve.FloodYValue = 0.0;

            SetBarColor(Color.Green);
        }

        /// <summary>
        /// Fill and line get the same color, so the bar outline matches its body.
        /// </summary>
        public virtual void SetBarColor(Color aColor)
        {
            TVCurve   aCurve  = (TVCurve)Trend.get_Curve(DEFAULT_XSCALE);
            TVFillStyle aFill = (TVFillStyle)aCurve.FillStyle;
            TVLineStyle aLine = (TVLineStyle)aCurve.LineStyle;

            int nColor = ColorTranslator.ToOle(aColor);

            aFill.Color = (uint)nColor;
            aLine.Color = (uint)nColor;
        }
        /// <summary>
        /// For example, with BarStartAtZero false and DataMinRange -500, a value of 40 gives points
        /// (-500, 1) and (40, 1). With it true, the bar runs from 0 to 40, and a value of -30 runs
        /// from 0 to -30.
        /// </summary>
        public virtual void SetActualBarValue(double aValue)
        {
            TVCurve   aCurve = (TVCurve)Trend.get_Curve(DEFAULT_XSCALE);
            TVData    aData  = (TVData)aCurve.Data;
            TVXScale  aScale = (TVXScale)aCurve.XScale;
            TVRange aXRange  = (TVRange)aScale.Range;

            Object aXData;
            Object aYData;
            Object aPenIndex;

            double[] dXData = new double[2];
            double[] dYData = new double[2];
            int[] iPenIndex = new int[2];

            if(BarStartAtZero == true)
                dXData[0] = 0;
            else
                dXData[0] = DataMinRange;
            dYData[0] = 1.0;
            iPenIndex[0] = 0;
            dXData[1] = aValue;
            dYData[1] = 1.0;
            iPenIndex[0] = 0;

            aXData = (object)dXData;
            aYData = (object)dYData;
            aPenIndex = (object)iPenIndex;

            // Overwrites the two existing points starting at index 0 instead of appending, so the
            // curve always holds exactly two points after setup.
            aData.ReplaceYData(0, ref aYData, ref aPenIndex, 0, 2);
            aData.ReplaceXData(0, ref aXData, 2);
        }
    }

    /// <summary>
    /// Bar with X scale 0 placed at the top, unrotated.
    /// </summary>
    public class CTrendBarTop : CTrendBar
    {
        /// <summary>
        /// Fixed set of constructors of the trend
        /// </summary>
        private CTrendBarTop() { }
        /// <summary>
        /// InitGlobalTrend must run before InitTrend, since the shared setup resets settings such
        /// as Rotated that the subclass then changes.
        /// </summary>
        public CTrendBarTop(ref AxDtmTrendViewer31 aTrend)
        {
            Trend = aTrend;

            InitGlobalTrend();
            InitTrend();
        }
        private void InitTrend()
        {
            TVXScale aAxisScale;

            //prepare first actual X scale
            aAxisScale = (TVXScale)Trend.get_XScale(0);

            //position in top
            TVPosition aPos = (TVPosition)aAxisScale.Position;

            aPos.SetPosition((short)0, (short)0, 0, 100);
        }

        /// <summary>
        /// Form resize change trend size
        /// </summary>
        /// <param name="aForm"></param>
        override public void ResizeTrend(UserControl aForm)
        {
            // Fills the host control exactly from its top-left corner.
            Trend.Width = aForm.Width;
            Trend.Left = 0;

            Trend.Height = aForm.Height;
            Trend.Top = 0;
        }

    }

    /// <summary>
    /// Same as CTrendBarTop except that the X scale position is set with 1 instead of 0 as its
    /// first argument.
    /// </summary>
    public class CTrendBarBottom : CTrendBar
    {
        /// <summary>
        /// Fixed set of constructors of the trend
        /// </summary>
        private CTrendBarBottom() { }
        public CTrendBarBottom(ref AxDtmTrendViewer31 aTrend)
        {
            Trend = aTrend;

            InitGlobalTrend();
            InitTrend();
        }
        private void InitTrend()
        {
            TVXScale aAxisScale;

            //prepare first actual X scale
            aAxisScale = (TVXScale)Trend.get_XScale(0);

            //position in bottom
            TVPosition aPos = (TVPosition)aAxisScale.Position;

            aPos.SetPosition((short)1, (short)0, 0, 100);
        }

        /// <summary>
        /// Form resize change trend size
        /// </summary>
        /// <param name="aForm"></param>
        override public void ResizeTrend(UserControl aForm)
        {
            Trend.Width = aForm.Width;
            Trend.Left = 0;

            Trend.Height = aForm.Height;
            Trend.Top = 0;
        }

    }

    /// <summary>
    /// Rotated bar with X scale 0 placed like the top variant.
    /// </summary>
    public class CTrendBarLeft : CTrendBar
    {
        /// <summary>
        /// Fixed set of constructors of the trend
        /// </summary>
        private CTrendBarLeft() { }
        public CTrendBarLeft(ref AxDtmTrendViewer31 aTrend)
        {
            Trend = aTrend;

            InitGlobalTrend();
            InitTrend();
        }
        private void InitTrend()
        {
            TVXScale aAxisScale;

            //prepare first actual X scale
            aAxisScale = (TVXScale)Trend.get_XScale(0);

            //first scale position
            TVPosition aPos = (TVPosition)aAxisScale.Position;

            aPos.SetPosition((short)0, (short)0, 0, 100);

            //rotation of the axis
            Trend.ScaleWidthFactor = 1.5f;
            // InitGlobalTrend set Rotated to false, so this override only holds because InitTrend
            // runs after it.
            Trend.Rotated          = true;
        }

        /// <summary>
        /// Form resize change trend size
        /// </summary>
        /// <param name="aForm"></param>
        override public void ResizeTrend(UserControl aForm)
        {
            Trend.Width = aForm.Width;
            Trend.Left = 0;

            Trend.Height = aForm.Height;
            Trend.Top = 0;
        }

    }

    /// <summary>
    /// Rotated bar with X scale 0 placed like the bottom variant.
    /// </summary>
    public class CTrendBarRight : CTrendBar
    {
        /// <summary>
        /// Fixed set of constructors of the trend
        /// </summary>
        private CTrendBarRight() { }
        public CTrendBarRight(ref AxDtmTrendViewer31 aTrend)
        {
            Trend = aTrend;

            InitGlobalTrend();
            InitTrend();
        }
        private void InitTrend()
        {
            TVXScale aAxisScale;

            //prepare first actual X scale
            aAxisScale = (TVXScale)Trend.get_XScale(0);

            //second scale position
            TVPosition aPos = (TVPosition)aAxisScale.Position;

            aPos.SetPosition((short)1, (short)0, 0, 100);

            //rotation of the axis
            Trend.ScaleWidthFactor = 1.5f;
            // As in CTrendBarLeft, this must follow InitGlobalTrend to take effect.
            Trend.Rotated = true;
        }

        /// <summary>
        /// Form resize change trend size
        /// </summary>
        /// <param name="aForm"></param>
        override public void ResizeTrend(UserControl aForm)
        {
            // Unlike the other three variants, the control is made one pixel wider and moved one
            // pixel left, so its first pixel column lies outside the host.
            Trend.Width = (aForm.Width + 1);
            Trend.Left = -1;

            Trend.Height = aForm.Height;
            Trend.Top = 0;
        }
    }

}
