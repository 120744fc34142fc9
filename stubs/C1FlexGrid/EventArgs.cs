// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: event
// arguments and handlers of the grid's events, the cell range and the hit test result.

using System;
using System.Drawing;

namespace C1.Win.C1FlexGrid
{
    public delegate void RowColEventHandler(object sender, RowColEventArgs e);
    public delegate void RangeEventHandler(object sender, RangeEventArgs e);
    public delegate void ValidateEditEventHandler(object sender, ValidateEditEventArgs e);
    public delegate void OwnerDrawCellEventHandler(object sender, OwnerDrawCellEventArgs e);
    public delegate void BeforeMouseDownEventHandler(object sender, BeforeMouseDownEventArgs e);

    /// <summary>A cell event; Cancel stops what the "Before" events announce.</summary>
    public class RowColEventArgs : EventArgs
    {
        public RowColEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; }
        public int Col { get; }
        public bool Cancel { get; set; }
    }

    public class ValidateEditEventArgs : RowColEventArgs
    {
        public ValidateEditEventArgs(int row, int col) : base(row, col) { }
    }

    /// <summary>A change of cursor or scroll position: the range before and after.</summary>
    public class RangeEventArgs : EventArgs
    {
        public RangeEventArgs(CellRange oldRange, CellRange newRange) { OldRange = oldRange; NewRange = newRange; }
        public CellRange OldRange { get; }
        public CellRange NewRange { get; }
        public bool Cancel { get; set; }
    }

    /// <summary>A mouse press, in client coordinates, before the grid handles it.</summary>
    public class BeforeMouseDownEventArgs : EventArgs
    {
        public BeforeMouseDownEventArgs(int x, int y) { X = x; Y = y; }
        public int X { get; }
        public int Y { get; }
    }

    /// <summary>
    /// One cell to paint. Style is a private copy of the cell's display style, so a handler may
    /// change it, Text and Image for this paint only. A handler that calls DrawCell paints the cell
    /// itself; otherwise the grid paints it afterwards with the (possibly changed) values.
    /// </summary>
    public class OwnerDrawCellEventArgs : EventArgs
    {
        private readonly C1FlexGrid m_Grid;

        internal OwnerDrawCellEventArgs(C1FlexGrid grid, Graphics g, int row, int col, Rectangle bounds, CellStyle style, string text, Image image)
        {
            m_Grid = grid; Graphics = g; Row = row; Col = col; Bounds = bounds; Style = style; Text = text; Image = image;
        }

        public Graphics Graphics { get; }
        public int Row { get; }
        public int Col { get; }
        public Rectangle Bounds { get; }
        public CellStyle Style { get; }
        public string Text { get; set; }
        public Image Image { get; set; }
        internal bool Drawn { get; private set; }

        public void DrawCell() { DrawCell(DrawCellFlags.All); }

        public void DrawCell(DrawCellFlags flags)
        {
            Drawn = true;
            m_Grid.PaintCell(Graphics, Row, Col, Bounds, Style, Text, Image, flags);
        }
    }

    /// <summary>What lies under a point of the grid.</summary>
    public struct HitTestInfo
    {
        internal HitTestInfo(int row, int col, HitTestTypeEnum type) { Row = row; Column = col; Type = type; }
        public int Row { get; }
        public int Column { get; }
        public HitTestTypeEnum Type { get; }
    }

    /// <summary>A block of cells from (r1, c1) to (r2, c2).</summary>
    public struct CellRange
    {
        private readonly C1FlexGrid m_Grid;
        private readonly int m_R1, m_C1, m_R2, m_C2;

        internal CellRange(C1FlexGrid grid, int r1, int c1, int r2, int c2)
        {
            m_Grid = grid; m_R1 = r1; m_C1 = c1; m_R2 = r2; m_C2 = c2;
        }

        public int TopRow { get { return Math.Min(m_R1, m_R2); } }
        internal int BottomRow { get { return Math.Max(m_R1, m_R2); } }
        public int LeftCol { get { return Math.Min(m_C1, m_C2); } }
        internal int RightCol { get { return Math.Max(m_C1, m_C2); } }
        public bool IsSingleCell { get { return m_R1 == m_R2 && m_C1 == m_C2; } }

        /// <summary>The own style of the top left cell (null if it has none); set gives it to every cell.</summary>
        public CellStyle Style
        {
            get { return m_Grid.GetCellStyle(TopRow, LeftCol); }
            set
            {
                for (int r = TopRow; r <= BottomRow; r++)
                    for (int c = LeftCol; c <= RightCol; c++)
                        m_Grid.SetCellStyle(r, c, value);
            }
        }

        /// <summary>The own style of the range, created (and given to every cell) when it has none.</summary>
        public CellStyle StyleNew
        {
            get
            {
                CellStyle style = Style;
                if (style == null)
                {
                    style = m_Grid.Styles.CreateUnnamed();
                    Style = style;
                }
                return style;
            }
        }
    }
}
