/*
 * Displays a title row (name, colon, value text and unit) above a horizontal trend bar that is
 * created in code and placed in the bar panel. The range, scale, font and zero-start settings are
 * not stored here; they pass straight through to the embedded trend bar. Setting the name or the
 * displayed value re-measures text with a hidden auto-sizing label, so the name and value columns
 * keep a fixed combined width while the text fits. Colors depend on the device-value switch. When
 * it is on, the chosen colors are applied as given; when it is off, gray versions derived from
 * each color's brightness are shown.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    public class ctl_BarChart : UserControl
    {
        private Panel pnlBar;
        private Panel pnlTitle;

        private Label lblName;
        private Label lbl3DLine;
        private Label lblColon;
        private Label txtValue;
        private Label lblUnit;
        /// <summary>
        /// Built in the constructor rather than in InitializeComponent, so designer settings never
        /// touch it.
        /// </summary>
        private TrendBar.ctl_TrendBar m_TrendBar;
        private Label label1;
        /// <summary>
        /// Hidden auto-sizing label that serves only as a ruler: its Text is overwritten to measure
        /// how wide some text renders in the shared bold Tahoma font.
        /// </summary>
        private Label lblTestNameSize;

        // #Note: If this value is true, it means the values of this control are derived from the real device.
        // So that the color of bar value and the color of scale bar will be settled automatically.
        // And the back color of the control beside the bar and scale will be set automatically.
        private bool m_IsDeviceValue = false;

        //	Bar Color to be set
        private Color m_BarBackColor = Color.Empty;
        //	Scale Background Color
        private Color m_ScaleBackColor = Color.Empty;
        //  Foreground Color
        private Color m_ForeColor = Color.Empty;

        // m_lblNameInitWidth is the width of control lblName, when initializing.
        private int m_lblNameInitWidth = 0;
        // m_txtValueInitWidth is the width of control txtValue, when initializing.
        private int m_txtValueInitWidth = 0;
        /// <summary>
        /// Stays null because InitializeComponent never creates it; Dispose checks for that.
        /// </summary>
        private System.ComponentModel.Container components = null;

        public ctl_BarChart()
        {
            InitializeComponent();

            // Must come after InitializeComponent, because pnlBar only exists once the designer
            // code has run.
            m_TrendBar = new TrendBar.ctl_TrendBar();

            // Starting ranges for the bar: actual range ±100, data, min and max range ±500, with
            // scale factor 1.
            m_TrendBar.ActualMaxRange = 100.0;
            m_TrendBar.ActualMinRange = -100.0;
            m_TrendBar.BorderStyle = BorderStyle.None;
            m_TrendBar.DataMaxRange = 500.0;
            m_TrendBar.DataMinRange = -500.0;
            m_TrendBar.DataWindow = true;
            m_TrendBar.Dock = DockStyle.Fill;
            m_TrendBar.DockPadding.Bottom = 4;
            m_TrendBar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            m_TrendBar.FontSize = 9;
            m_TrendBar.MaxRange = 500.0;
            m_TrendBar.MinRange = -500.0;
            m_TrendBar.Name = "ctl_TrendBar1";
            m_TrendBar.ScaleWithFactor = 1.0;
            m_TrendBar.BarStartAtZero = false;

            this.pnlBar.Controls.Add(m_TrendBar);

            // Measures the designer's placeholder texts, "Name" and "-0.007", and keeps those
            // widths as the baseline that ResizeDisplayObjects works from.
            m_lblNameInitWidth = GetRequiredTextWidth(BarChartTextPart.Label);
            m_txtValueInitWidth = GetRequiredTextWidth(BarChartTextPart.Value);

            m_IsDeviceValue = false;
        }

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

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.pnlBar = new System.Windows.Forms.Panel();
            this.pnlTitle = new System.Windows.Forms.Panel();
            this.lblUnit = new System.Windows.Forms.Label();
            this.txtValue = new System.Windows.Forms.Label();
            this.lblColon = new System.Windows.Forms.Label();
            this.lblName = new System.Windows.Forms.Label();
            this.lbl3DLine = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.lblTestNameSize = new System.Windows.Forms.Label();
            this.pnlBar.SuspendLayout();
            this.pnlTitle.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlBar
            // 
            this.pnlBar.Controls.Add(this.label1);
            this.pnlBar.Controls.Add(this.pnlTitle);
            this.pnlBar.Controls.Add(this.lbl3DLine);
            this.pnlBar.Controls.Add(this.lblTestNameSize);
            this.pnlBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlBar.Location = new System.Drawing.Point(0, 0);
            this.pnlBar.Name = "pnlBar";
            this.pnlBar.Size = new System.Drawing.Size(688, 56);
            this.pnlBar.TabIndex = 3;
            // 
            // pnlTitle
            // 
            this.pnlTitle.Controls.Add(this.lblUnit);
            this.pnlTitle.Controls.Add(this.txtValue);
            this.pnlTitle.Controls.Add(this.lblColon);
            this.pnlTitle.Controls.Add(this.lblName);
            this.pnlTitle.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlTitle.DockPadding.Left = 10;
            this.pnlTitle.Location = new System.Drawing.Point(0, 0);
            this.pnlTitle.Name = "pnlTitle";
            this.pnlTitle.Size = new System.Drawing.Size(688, 20);
            this.pnlTitle.TabIndex = 14;
            // 
            // lblUnit
            // 
            this.lblUnit.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblUnit.Font = new System.Drawing.Font("Tahoma", 9.75f, FontStyle.Bold);
            this.lblUnit.Location = new System.Drawing.Point(188, 0);
            this.lblUnit.Name = "lblUnit";
            this.lblUnit.Size = new System.Drawing.Size(172, 20);
            this.lblUnit.TabIndex = 23;
            this.lblUnit.Text = "Unit";
            this.lblUnit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtValue
            // 
            this.txtValue.Dock = System.Windows.Forms.DockStyle.Left;
            this.txtValue.Font = new System.Drawing.Font("Tahoma", 9.75f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.txtValue.Location = new System.Drawing.Point(88, 0);
            this.txtValue.Name = "txtValue";
            this.txtValue.Size = new System.Drawing.Size(100, 20);
            this.txtValue.TabIndex = 22;
            this.txtValue.Text = "-0.007";
            this.txtValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblColon
            // 
            this.lblColon.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblColon.Font = new System.Drawing.Font("Tahoma", 9.75f, FontStyle.Bold);
            this.lblColon.Location = new System.Drawing.Point(80, 0);
            this.lblColon.Name = "lblColon";
            this.lblColon.Size = new System.Drawing.Size(8, 20);
            this.lblColon.TabIndex = 20;
            this.lblColon.Text = ":";
            this.lblColon.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblName
            // 
            this.lblName.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblName.Font = new System.Drawing.Font("Tahoma", 9.75f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblName.Location = new System.Drawing.Point(10, 0);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(70, 20);
            this.lblName.TabIndex = 2;
            this.lblName.Text = "Name";
            this.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lbl3DLine
            // 
            this.lbl3DLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lbl3DLine.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lbl3DLine.Location = new System.Drawing.Point(0, 54);
            this.lbl3DLine.Name = "lbl3DLine";
            this.lbl3DLine.Size = new System.Drawing.Size(688, 2);
            this.lbl3DLine.TabIndex = 13;
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(152, 40);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(288, 16);
            this.label1.TabIndex = 15;
            this.label1.Text = "Hier wird das TrendBar Control dynamisch eingefügt !!!";
            this.label1.Visible = false;
            // 
            // lblTestNameSize
            // 
            this.lblTestNameSize.AutoSize = true;
            this.lblTestNameSize.Font = new System.Drawing.Font("Tahoma", 9.75f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblTestNameSize.Location = new System.Drawing.Point(8, 24);
            this.lblTestNameSize.Name = "lblTestNameSize";
            this.lblTestNameSize.Size = new System.Drawing.Size(44, 19);
            this.lblTestNameSize.TabIndex = 4;
            this.lblTestNameSize.Text = "Name";
            this.lblTestNameSize.Visible = false;
            // 
            // ctl_BarChart
            // 
            this.Controls.Add(this.pnlBar);
            this.Name = "ctl_BarChart";
            this.Size = new System.Drawing.Size(688, 56);
            this.pnlBar.ResumeLayout(false);
            this.pnlTitle.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Called after the name or value text changes. A name wider than its baseline makes
        /// lblName auto-size; otherwise lblName keeps its baseline width. The value label then
        /// takes whatever room is left of the combined baseline, or its own measured width if that
        /// no longer fits. Example with baselines 40 and 50: a name of 60 and a value of 20 total
        /// 80, which is within 90, so txtValue becomes 90 - 60 = 30 and the unit label keeps its
        /// position.
        /// </summary>
        private void ResizeDisplayObjects()        
        {
            lblTestNameSize.Text = lblName.Text;
            lblName.AutoSize = (lblTestNameSize.Width > m_lblNameInitWidth);
            if (!lblName.AutoSize)
            {
                lblName.Width = m_lblNameInitWidth;
            }

            lblTestNameSize.Text = txtValue.Text;
            bool expanded = (lblName.Width + lblTestNameSize.Width > m_lblNameInitWidth + m_txtValueInitWidth);
            if (expanded)
            {
                txtValue.Width = lblTestNameSize.Width;
            }
            else
            {
                txtValue.Width = m_lblNameInitWidth + m_txtValueInitWidth - lblName.Width;
            }
        }

        /// <summary>
        /// Returns the measured width of one title part's current text, or 0 for a value outside
        /// the three cases. It leaves lblTestNameSize holding that part's text.
        /// </summary>
        private int GetRequiredTextWidth(BarChartTextPart textPart)
        {
            switch (textPart)
            {
                case BarChartTextPart.Label:
                    lblTestNameSize.Text = lblName.Text;
                    return lblTestNameSize.Width;
                case BarChartTextPart.Value:
                    lblTestNameSize.Text = txtValue.Text;
                    return lblTestNameSize.Width;
                case BarChartTextPart.Unit:
                    lblTestNameSize.Text = lblUnit.Text;
                    return lblTestNameSize.Width;
            }

            return 0;
        }

        /// <summary>
        /// Counterpart to GetRequiredTextWidth; a part value outside the three cases changes
        /// nothing.
        /// </summary>
        private void SetTextWidth(BarChartTextPart textPart, int width)
        {
            switch (textPart)
            {
                case BarChartTextPart.Label:
                    lblName.Width = width;
                    break;
                case BarChartTextPart.Value:
                    txtValue.Width = width;
                    break;
                case BarChartTextPart.Unit:
                    lblUnit.Width = width;
                    break;
            }
        }

        /// <summary>
        /// Uses HSL lightness (0 to 1) scaled to 0 to 255. Pure red (255,0,0) has lightness 0.5 and
        /// becomes (127,127,127). The result is always opaque, so the alpha value is lost.
        /// </summary>
        private Color ColorToGray(Color color)
        {
            float brightness = (color.GetBrightness() * 255.0f);
            return Color.FromArgb((int)brightness, (int)brightness, (int)brightness);
        }

        /// <summary>
        /// Blends toward white, with each channel becoming 255·(1 − 1/portion) + channel/portion.
        /// The channel division is integer division because the byte is divided by a uint. With
        /// portion 2, gray 127 gives 127.5 + 63 = 190. Portion 1 returns the color unchanged, and
        /// portion must not be 0.
        /// </summary>
        private Color GetBrighterColor(Color color, uint portion)
        {
            double requestedColorPortion = 255.0 * (1.0 - (1.0 / portion));
            return Color.FromArgb((int)(requestedColorPortion + color.R / portion), (int)(requestedColorPortion + color.G / portion), (int)(requestedColorPortion + color.B / portion));
        }

        /// <summary>
        /// Scales each channel by (1 − 1/portion). Portion 2 halves every channel; portion 1 gives
        /// black.
        /// </summary>
        private Color GetDarkerColor(Color color, int portion)
        {
            double requestedColorPortion = 1.0 - (1.0 / portion);
            return Color.FromArgb((int)(color.R * requestedColorPortion), (int)(color.G * requestedColorPortion), (int)(color.B * requestedColorPortion));
        }

        /// <summary>
        /// If no explicit scale color has been set (Empty), the control's own BackColor is used. In
        /// non-device mode the chosen color is then converted to gray.
        /// </summary>
        private void UpdateScaleBackColor()
        {
            Color backColor = BackColor;

            if (m_IsDeviceValue)
            {
                if (m_ScaleBackColor == Color.Empty)
                {
                    this.m_TrendBar.ScaleBackColor = backColor;
                }
                else
                {
                    this.m_TrendBar.ScaleBackColor = m_ScaleBackColor;
                }
            }
            else 
            {
                if (m_ScaleBackColor == Color.Empty)
                {
                    this.m_TrendBar.ScaleBackColor = ColorToGray(backColor);
                }
                else
                {
                    this.m_TrendBar.ScaleBackColor = ColorToGray(m_ScaleBackColor);
                }
            }
        }

        /// <summary>
        /// Recolors the title panel and the trend bar from the control's current BackColor, not
        /// from the argument. It then refreshes the scale color, which may also depend on
        /// BackColor.
        /// </summary>
        private void UpdateChildrenBackColor(Color backColor)
        {
            Color currentBackColor = BackColor;
            Color grayColor;

            if (m_IsDeviceValue)
            {
                this.pnlTitle.BackColor = currentBackColor;
                this.m_TrendBar.BackColor = currentBackColor;
            }
            else
            {
                grayColor = ColorToGray(currentBackColor);
                this.pnlTitle.BackColor = grayColor;
                this.m_TrendBar.BackColor = grayColor;
            }

            UpdateScaleBackColor();
        }

        private void UpdateChildrenForeColor()
        {
            Color foreColor = ForeColor;

            if (m_IsDeviceValue)
            {
                this.pnlTitle.ForeColor = foreColor;
                this.m_TrendBar.ForeColor = foreColor;
                this.m_TrendBar.ScaleForeColor = foreColor;
            }
            else 
            {
                // Converts to gray, then moves that gray halfway to white, so black text becomes
                // (127,127,127) and reads as dimmed.
                Color grayColor = GetBrighterColor(ColorToGray(foreColor), 2);
                this.pnlTitle.ForeColor = grayColor;
                this.m_TrendBar.ForeColor = grayColor;
                this.m_TrendBar.ScaleForeColor = grayColor;
            }
        }

        /// <summary>
        /// Non-device mode shows only the gray equivalent of the stored bar color; the stored color
        /// itself is kept and restored when device mode is switched on.
        /// </summary>
        private void UpdateBarBackColor()
        {
            if (m_IsDeviceValue)
            {
                m_TrendBar.BarBackColor = m_BarBackColor;
            }
            else
            {
                Color color = ColorToGray(m_BarBackColor);
                m_TrendBar.BarBackColor = color;
            }
        }

        public string Label
        {
            get { return lblName.Text; }
            // Re-layout is needed so the value and unit labels move to fit the new name width.
            set { lblName.Text = value; ResizeDisplayObjects(); }
        }

        public string Unit
        {
            get { return lblUnit.Text; }
            // Unlike Label and DisplayValue, changing the unit does not trigger a re-layout.
            set { lblUnit.Text = value; }
        }

        public string DisplayValue
        {
            get { return this.txtValue.Text; }
            set { this.txtValue.Text = value; ResizeDisplayObjects(); }
        }

        public double BarValue
        {
            // Write-only; the value goes to the trend bar through a method call rather than being
            // stored here.
            set { this.m_TrendBar.ActualBarValue(value); }
        }

        public double ScaleWithFactor
        {
            get { return m_TrendBar.ScaleWithFactor; }
            set { m_TrendBar.ScaleWithFactor = value; }
        }

        public int FontSize
        {
            get { return m_TrendBar.FontSize; }
            set { m_TrendBar.FontSize = value; }
        }

        public bool BarStartAtZero
        {
            get { return m_TrendBar.BarStartAtZero; }
            set { m_TrendBar.BarStartAtZero = value; }
        }

        /// <summary>
        /// This and the following range properties keep no copy; reads always reflect the trend
        /// bar's current values.
        /// </summary>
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

        public bool DataWindow
        {
            get { return m_TrendBar.DataWindow; }
            set { m_TrendBar.DataWindow = value; }
        }

        public Color BarBackColor
        {
            get { return m_BarBackColor; }

            set
            {
                // The equality check skips the trend bar update when the same color is assigned
                // again.
                if (m_BarBackColor != value)
                {
                    m_BarBackColor = value;
                    UpdateBarBackColor();
                }
            }
        }

        public Color ScaleBackColor
        {
            get { return m_ScaleBackColor; }

            set
            {
                if (m_ScaleBackColor != value)
                {
                    m_ScaleBackColor = value;
                    UpdateScaleBackColor();
                }
            }
        }

        public bool IsDeviceValue
        {
            get { return m_IsDeviceValue; }

            set
            {
                // Switching modes refreshes every derived color group (children's back color, fore
                // color and bar color), because each of them depends on the mode.
                if (m_IsDeviceValue != value)
                {
                    m_IsDeviceValue = value;
                    UpdateChildrenBackColor(m_ScaleBackColor);
                    UpdateChildrenForeColor();
                    UpdateBarBackColor();
                }
            }
        }

        /// <summary>
        /// Passes straight to the trend bar without going through the device-mode gray conversion
        /// used by BarBackColor.
        /// </summary>
        public void SetBarColor(Color aColor)
        {
            m_TrendBar.SetBarColor(aColor);
        }

        public override Color BackColor
        {
            get { return base.BackColor; }

            set
            {
                try
                {
                    // Children are recolored only when the color actually changes. Any exception
                    // raised while setting or recoloring is caught and dropped, so the setter
                    // never throws.
                    if (base.BackColor != value)
                    {
                        base.BackColor = value;
                        UpdateChildrenBackColor(value);
                    }
                }
                catch (Exception e)
                {
                    string message = e.Message;
                }
            }
        }

        public override Color ForeColor
        {
            get { return base.ForeColor; }

            set
            {
                try
                {
                    // As with BackColor, an unchanged color does nothing, and any exception is
                    // caught and discarded.
                    if (base.ForeColor != value)
                    {
                        base.ForeColor = value;
                        UpdateChildrenForeColor();
                    }
                }
                catch (Exception e)
                {
                    string message = e.Message;
                }
            }
        }

    }
}
