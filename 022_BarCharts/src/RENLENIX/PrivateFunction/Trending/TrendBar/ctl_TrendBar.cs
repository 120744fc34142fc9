/*
 * Wraps a trend viewer control so that it draws one bar with a scale, and leaves that setup to a
 * CTrendBarBottom helper which gets the viewer by reference. Almost every property and method
 * forwards to the helper; only the two background colors are set on the viewer directly. Resizing
 * the control passes this control on to the helper through ResizeTrend.
 */
namespace RENLENIX.PrivateFunction.Trending.TrendBar
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    using AxTalneFen;
    using LANTAVIA.TrendBar;

    /// <summary>
    /// One horizontal bar with its scale below: a trend viewer set up as a bar by CTrendBarBottom.
    /// </summary>
    public class ctl_TrendBar : UserControl
    {
        /// <summary>
        /// The viewer that does the drawing; at creation it fills the control at 400 by 48.
        /// </summary>
        private AxDtmTrendViewer31 m_Trend;
        private CTrendBar m_TrendBar;

        private System.ComponentModel.Container components = null;

        public ctl_TrendBar()
        {
            InitializeComponent();
            // Must come after InitializeComponent, which creates m_Trend; the helper gets the
            // field by reference.
            m_TrendBar = new CTrendBarBottom(ref m_Trend);
        }

        #region Component Designer generated code
        private void InitializeComponent()
        {
            this.m_Trend = new AxTalneFen.AxDtmTrendViewer31();
            ((System.ComponentModel.ISupportInitialize)(this.m_Trend)).BeginInit();
            this.SuspendLayout();
            // 
            // m_Trend
            // 
            this.m_Trend.Location = new System.Drawing.Point(0, 0);
            this.m_Trend.Name = "m_Trend";
            this.m_Trend.Size = new System.Drawing.Size(400, 48);
            this.m_Trend.TabIndex = 0;
            // 
            // ctl_TrendBar
            // 
            this.Controls.Add(this.m_Trend);
            this.Name = "ctl_TrendBar";
            this.Size = new System.Drawing.Size(400, 48);
            this.Resize += new System.EventHandler(this.ctl_TrendBar_Resize);
            ((System.ComponentModel.ISupportInitialize)(this.m_Trend)).EndInit();
            this.ResumeLayout(false);
        }
        #endregion

        /// <summary>
        /// Only the designer container is disposed here; m_Trend is a child control and is disposed
        /// with the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region bar
        /// <summary>
        /// Shows the value as the bar's length
        /// </summary>
        public void ActualBarValue(double aValue)
        {
            m_TrendBar.SetActualBarValue(aValue);
        }

        public void SetBarColor(Color aColor)
        {
            m_TrendBar.SetBarColor(aColor);
        }

        public double ActualMinRange
        {
            get { return m_TrendBar.ActualMinRange; }
            set { m_TrendBar.ActualMinRange = value; }
        }

        public double ActualMaxRange
        {
            get { return m_TrendBar.ActualMaxRange; }
            set { m_TrendBar.ActualMaxRange = value; }
        }

        public double DataMinRange
        {
            get { return m_TrendBar.DataMinRange; }
            set { m_TrendBar.DataMinRange = value; }
        }

        public double DataMaxRange
        {
            get { return m_TrendBar.DataMaxRange; }
            set { m_TrendBar.DataMaxRange = value; }
        }

        public double MinRange
        {
            get { return m_TrendBar.MinRange; }
            set { m_TrendBar.MinRange = value; }
        }

        public double MaxRange
        {
            get { return m_TrendBar.MaxRange; }
            set { m_TrendBar.MaxRange = value; }
        }

        public double ScaleWithFactor
        {
            get { return m_TrendBar.ScaleWithFactor; }
            set { m_TrendBar.ScaleWithFactor = value; }
        }

        public bool BarStartAtZero
        {
            get { return m_TrendBar.BarStartAtZero; }
            set { m_TrendBar.BarStartAtZero = value; }
        }

        public bool DataWindow
        {
            get { return m_TrendBar.DataWindow; }
            set { m_TrendBar.DataWindow = value; }
        }

        public int FontSize
        {
            get { return m_TrendBar.FontSize; }
            set { m_TrendBar.FontSize = value; }
        }
        #endregion

        #region colors
        /// <summary>
        /// Background of the bar area
        /// </summary>
        public Color BarBackColor
        {
            // Set on the viewer itself rather than through the helper, unlike ScaleForeColor.
            get { return m_Trend.TrendBackColor; }
            set { m_Trend.TrendBackColor = value; }
        }

        /// <summary>
        /// Background around the bar, behind the scale
        /// </summary>
        public Color ScaleBackColor
        {
            // The viewer's control background shows around the bar area, which is where the scale
            // is drawn.
            get { return m_Trend.CtlBackColor; }
            set { m_Trend.CtlBackColor = value; }
        }

        public Color ScaleForeColor
        {
            get { return m_TrendBar.ScaleForeColor; }
            set { m_TrendBar.ScaleForeColor = value; }
        }
        #endregion

        private void ctl_TrendBar_Resize(object sender, EventArgs e)
        {
            // The helper receives the whole control, so it can read the new size from it.
            if (m_TrendBar != null)
                m_TrendBar.ResizeTrend(this);
        }
    }
}
