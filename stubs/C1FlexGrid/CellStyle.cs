// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: cell styles.
// A style holds only the values set on it and takes the others from its parent (Normal for every
// style but Normal itself), Normal from the grid (font) and fixed defaults. The grid lays the own
// values of column, row and cell styles over Normal or Fixed to get the style a cell is shown in.

using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public class CellStyle
    {
        internal readonly C1FlexGrid m_Grid;       // null for the display copies handed to painting
        internal CellStyle m_Parent;
        internal bool m_IsEmptyArea;
        private Color? m_BackColor, m_ForeColor;
        private Font m_Font;
        private TextAlignEnum? m_TextAlign;
        private ImageAlignEnum? m_ImageAlign;
        private int? m_ImageSpacing;
        private DisplayEnum? m_Display;
        private StringTrimming? m_Trimming;
        private Type m_DataType;
        private string m_ComboList;
        private object m_UserData;

        internal CellStyle(C1FlexGrid grid, string name, CellStyle parent)
        {
            m_Grid = grid;
            Name = name;
            m_Parent = parent;
            Border = new CellBorder(this);
            Margins = new CellMargins(this);
        }

        public string Name { get; }
        public CellBorder Border { get; }
        public CellMargins Margins { get; }

        public Color BackColor
        {
            get { return m_BackColor ?? m_Parent?.BackColor ?? (m_IsEmptyArea && m_Grid != null ? m_Grid.BackColor : SystemColors.Window); }
            set { m_BackColor = value; Changed(); }
        }

        public Color ForeColor
        {
            get { return m_ForeColor ?? m_Parent?.ForeColor ?? SystemColors.WindowText; }
            set { m_ForeColor = value; Changed(); }
        }

        public Font Font
        {
            get { return m_Font ?? m_Parent?.Font ?? m_Grid?.Font ?? Control.DefaultFont; }
            set { m_Font = value; Changed(); }
        }

        public TextAlignEnum TextAlign
        {
            get { return m_TextAlign ?? m_Parent?.TextAlign ?? TextAlignEnum.GeneralCenter; }
            set { m_TextAlign = value; Changed(); }
        }

        public ImageAlignEnum ImageAlign
        {
            get { return m_ImageAlign ?? m_Parent?.ImageAlign ?? ImageAlignEnum.LeftCenter; }
            set { m_ImageAlign = value; Changed(); }
        }

        /// <summary>Pixels between the image and the text of a Stack cell.</summary>
        public int ImageSpacing
        {
            get { return m_ImageSpacing ?? m_Parent?.ImageSpacing ?? 2; }
            set { m_ImageSpacing = value; Changed(); }
        }

        public DisplayEnum Display
        {
            get { return m_Display ?? m_Parent?.Display ?? DisplayEnum.Stack; }
            set { m_Display = value; Changed(); }
        }

        public StringTrimming Trimming
        {
            get { return m_Trimming ?? m_Parent?.Trimming ?? StringTrimming.None; }
            set { m_Trimming = value; Changed(); }
        }

        /// <summary>typeof(bool) shows the cell as a check box that a click toggles.</summary>
        public Type DataType
        {
            get { return m_DataType ?? m_Parent?.DataType; }
            set { m_DataType = value; Changed(); }
        }

        /// <summary>"a|b|c" edits the cell with a list of these items; "..." gives the cell a button (CellButtonClick).</summary>
        public string ComboList
        {
            get { return m_ComboList ?? m_Parent?.ComboList ?? ""; }
            set { m_ComboList = value; Changed(); }
        }

        public object UserData
        {
            get { return m_UserData; }
            set { m_UserData = value; }
        }

        internal void Changed()
        {
            m_Grid?.Invalidate();
        }

        /// <summary>A copy with every value fixed, detached from the grid.</summary>
        internal CellStyle Resolved()
        {
            var copy = new CellStyle(null, Name, null);
            copy.m_BackColor = BackColor; copy.m_ForeColor = ForeColor; copy.m_Font = Font;
            copy.m_TextAlign = TextAlign; copy.m_ImageAlign = ImageAlign; copy.m_ImageSpacing = ImageSpacing;
            copy.m_Display = Display; copy.m_Trimming = Trimming; copy.m_DataType = DataType;
            copy.m_ComboList = ComboList; copy.m_UserData = UserData;
            copy.Border.CopyFrom(Border, true);
            copy.Margins.CopyFrom(Margins, true);
            return copy;
        }

        /// <summary>Lays the values set on this style itself over <paramref name="target"/>.</summary>
        internal void OverlayOnto(CellStyle target)
        {
            if (m_BackColor.HasValue) target.m_BackColor = m_BackColor;
            if (m_ForeColor.HasValue) target.m_ForeColor = m_ForeColor;
            if (m_Font != null) target.m_Font = m_Font;
            if (m_TextAlign.HasValue) target.m_TextAlign = m_TextAlign;
            if (m_ImageAlign.HasValue) target.m_ImageAlign = m_ImageAlign;
            if (m_ImageSpacing.HasValue) target.m_ImageSpacing = m_ImageSpacing;
            if (m_Display.HasValue) target.m_Display = m_Display;
            if (m_Trimming.HasValue) target.m_Trimming = m_Trimming;
            if (m_DataType != null) target.m_DataType = m_DataType;
            if (m_ComboList != null) target.m_ComboList = m_ComboList;
            if (m_UserData != null) target.m_UserData = m_UserData;
            target.Border.CopyFrom(Border, false);
            target.Margins.CopyFrom(Margins, false);
        }

        internal void Reset()
        {
            m_BackColor = m_ForeColor = null; m_Font = null; m_TextAlign = null; m_ImageAlign = null;
            m_ImageSpacing = null; m_Display = null; m_Trimming = null; m_DataType = null;
            m_ComboList = null; m_UserData = null;
            Border.Reset(); Margins.Reset();
        }

        /// <summary>Applies the designer's "Key:Value;Key:Value;" text (StyleInfo).</summary>
        internal void ApplyInfo(string info)
        {
            foreach (string entry in info.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int colon = entry.IndexOf(':');
                if (colon < 0) continue;
                string key = entry.Substring(0, colon).Trim();
                string value = entry.Substring(colon + 1).Trim().Trim('"');
                string[] parts = value.Split(',');
                // Only the keys in this switch are read: any other key in the text, such as
                // Trimming, ComboList, ImageSpacing or WordWrap, is skipped silently in this stub,
                // unlike C1FlexGrid, whose style text applies every style property it names.
                switch (key)
                {
                    case "BackColor": BackColor = ColorTranslator.FromHtml(value); break;
                    case "ForeColor": ForeColor = ColorTranslator.FromHtml(value); break;
                    case "Font": Font = (Font)new FontConverter().ConvertFromInvariantString(value); break;
                    case "Display": Display = (DisplayEnum)Enum.Parse(typeof(DisplayEnum), value); break;
                    case "TextAlign": TextAlign = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), value); break;
                    case "ImageAlign": ImageAlign = (ImageAlignEnum)Enum.Parse(typeof(ImageAlignEnum), value); break;
                    case "DataType": DataType = Type.GetType(value); break;
                    case "Margins":
                        Margins.Left = int.Parse(parts[0], CultureInfo.InvariantCulture);
                        Margins.Top = int.Parse(parts[1], CultureInfo.InvariantCulture);
                        Margins.Right = int.Parse(parts[2], CultureInfo.InvariantCulture);
                        Margins.Bottom = int.Parse(parts[3], CultureInfo.InvariantCulture);
                        break;
                    case "Border":
                        Border.Style = (BorderStyleEnum)Enum.Parse(typeof(BorderStyleEnum), parts[0].Trim());
                        Border.Width = int.Parse(parts[1], CultureInfo.InvariantCulture);
                        Border.Color = ColorTranslator.FromHtml(parts[2].Trim());
                        Border.Direction = (BorderDirEnum)Enum.Parse(typeof(BorderDirEnum), parts[3].Trim());
                        break;
                }
            }
        }
    }

    /// <summary>The cell border: a line of Width pixels along the bottom (Horizontal), the right (Vertical) or both.</summary>
    public class CellBorder
    {
        private readonly CellStyle m_Owner;
        private BorderStyleEnum? m_Style;
        private BorderDirEnum? m_Direction;
        private int? m_Width;
        private Color? m_Color;

        internal CellBorder(CellStyle owner) { m_Owner = owner; }

        private CellBorder Parent { get { return m_Owner.m_Parent?.Border; } }

        public BorderStyleEnum Style
        {
            get { return m_Style ?? Parent?.Style ?? (m_Owner.m_IsEmptyArea ? BorderStyleEnum.None : BorderStyleEnum.Flat); }
            set { m_Style = value; m_Owner.Changed(); }
        }

        public BorderDirEnum Direction
        {
            get { return m_Direction ?? Parent?.Direction ?? BorderDirEnum.Both; }
            set { m_Direction = value; m_Owner.Changed(); }
        }

        public int Width
        {
            get { return m_Width ?? Parent?.Width ?? 1; }
            set { m_Width = value; m_Owner.Changed(); }
        }

        public Color Color
        {
            get { return m_Color ?? Parent?.Color ?? SystemColors.ControlDark; }
            set { m_Color = value; m_Owner.Changed(); }
        }

        internal void CopyFrom(CellBorder other, bool resolved)
        {
            if (resolved) { m_Style = other.Style; m_Direction = other.Direction; m_Width = other.Width; m_Color = other.Color; return; }
            if (other.m_Style.HasValue) m_Style = other.m_Style;
            if (other.m_Direction.HasValue) m_Direction = other.m_Direction;
            if (other.m_Width.HasValue) m_Width = other.m_Width;
            if (other.m_Color.HasValue) m_Color = other.m_Color;
        }

        internal void Reset() { m_Style = null; m_Direction = null; m_Width = null; m_Color = null; }
    }

    /// <summary>Space in pixels between the cell's border and its content.</summary>
    public class CellMargins
    {
        private readonly CellStyle m_Owner;
        private int? m_Left, m_Top, m_Right, m_Bottom;

        internal CellMargins(CellStyle owner) { m_Owner = owner; }

        private CellMargins Parent { get { return m_Owner.m_Parent?.Margins; } }

        public int Left { get { return m_Left ?? Parent?.Left ?? 1; } set { m_Left = value; m_Owner.Changed(); } }
        public int Top { get { return m_Top ?? Parent?.Top ?? 1; } set { m_Top = value; m_Owner.Changed(); } }
        public int Right { get { return m_Right ?? Parent?.Right ?? 1; } set { m_Right = value; m_Owner.Changed(); } }
        public int Bottom { get { return m_Bottom ?? Parent?.Bottom ?? 1; } set { m_Bottom = value; m_Owner.Changed(); } }

        internal void CopyFrom(CellMargins other, bool resolved)
        {
            if (resolved) { m_Left = other.Left; m_Top = other.Top; m_Right = other.Right; m_Bottom = other.Bottom; return; }
            if (other.m_Left.HasValue) m_Left = other.m_Left;
            if (other.m_Top.HasValue) m_Top = other.m_Top;
            if (other.m_Right.HasValue) m_Right = other.m_Right;
            if (other.m_Bottom.HasValue) m_Bottom = other.m_Bottom;
        }

        internal void Reset() { m_Left = m_Top = m_Right = m_Bottom = null; }
    }

    /// <summary>The grid's named styles: the built-in ones of CellStyleEnum and those added by name.</summary>
    public class CellStyleCollection : IEnumerable
    {
        private readonly C1FlexGrid m_Grid;
        private readonly Dictionary<string, CellStyle> m_Styles = new Dictionary<string, CellStyle>(StringComparer.OrdinalIgnoreCase);

        internal CellStyleCollection(C1FlexGrid grid)
        {
            m_Grid = grid;
            var normal = new CellStyle(grid, "Normal", null);
            m_Styles.Add(normal.Name, normal);
            foreach (CellStyleEnum id in Enum.GetValues(typeof(CellStyleEnum)))
                if (id != CellStyleEnum.Normal)
                    m_Styles.Add(id.ToString(), new CellStyle(grid, id.ToString(), id == CellStyleEnum.EmptyArea ? null : normal));
            // The empty area takes the grid's BackColor until a colour is set on it.
            this[CellStyleEnum.EmptyArea].m_IsEmptyArea = true;
            SetBuiltInDefaults();
        }

        public CellStyle this[CellStyleEnum id] { get { return m_Styles[id.ToString()]; } }

        /// <summary>The style of that name, or null.</summary>
        public CellStyle this[string name]
        {
            get { CellStyle style; return m_Styles.TryGetValue(name, out style) ? style : null; }
        }

        public CellStyle Fixed { get { return this[CellStyleEnum.Fixed]; } }
        public CellStyle EmptyArea { get { return this[CellStyleEnum.EmptyArea]; } }
        internal CellStyle Normal { get { return this[CellStyleEnum.Normal]; } }

        /// <summary>Adds a style of that name based on Normal; a name already present gives the existing style.</summary>
        public CellStyle Add(string name)
        {
            CellStyle style = this[name];
            if (style == null)
            {
                style = new CellStyle(m_Grid, name, Normal);
                m_Styles.Add(name, style);
            }
            return style;
        }

        /// <summary>Removes the added styles and sets the built-in ones back to their defaults.</summary>
        public void Clear()
        {
            foreach (string name in new List<string>(m_Styles.Keys))
            {
                if (Enum.IsDefined(typeof(CellStyleEnum), name)) m_Styles[name].Reset();
                else m_Styles.Remove(name);
            }
            SetBuiltInDefaults();
            m_Grid.Invalidate();
        }

        internal CellStyle CreateUnnamed()
        {
            return new CellStyle(m_Grid, "", Normal);
        }

        private void SetBuiltInDefaults()
        {
            Fixed.BackColor = SystemColors.Control;
            Fixed.ForeColor = SystemColors.ControlText;
            this[CellStyleEnum.Highlight].BackColor = SystemColors.Highlight;
            this[CellStyleEnum.Highlight].ForeColor = SystemColors.HighlightText;
        }

        public IEnumerator GetEnumerator() { return m_Styles.Values.GetEnumerator(); }
    }
}
