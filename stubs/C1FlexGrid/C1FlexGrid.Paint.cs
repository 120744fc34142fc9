// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: painting.
// The header (fixed) rows and columns stay in place, the other cells scroll beneath them. Each
// cell is painted in its display style; in OwnerDraw mode the OwnerDrawCell handler comes first.
// Cells of a row with AllowMerging (grid AllowMerging Free) that hold equal data side by side are
// painted as one.

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public partial class C1FlexGrid
    {
        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            using (var brush = new SolidBrush(m_Styles.EmptyArea.BackColor))
                g.FillRectangle(brush, ClientRectangle);

            int fixedRows = FixedRowCount, fixedCols = FixedColCount;
            int fixedHeight = RowTop(fixedRows), fixedWidth = ColLeft(fixedCols);
            Rectangle client = ClientRectangle;
            PaintRegion(g, 0, fixedRows, 0, fixedCols, Rectangle.Intersect(client, new Rectangle(0, 0, fixedWidth, fixedHeight)));
            PaintRegion(g, 0, fixedRows, fixedCols, m_Cols.Count, Rectangle.FromLTRB(fixedWidth, 0, client.Right, Math.Min(fixedHeight, client.Bottom)));
            PaintRegion(g, fixedRows, m_Rows.Count, 0, fixedCols, Rectangle.FromLTRB(0, fixedHeight, Math.Min(fixedWidth, client.Right), client.Bottom));
            PaintRegion(g, fixedRows, m_Rows.Count, fixedCols, m_Cols.Count, Rectangle.FromLTRB(fixedWidth, fixedHeight, client.Right, client.Bottom));
            base.OnPaint(e);
        }

        private void PaintRegion(Graphics g, int row0, int row1, int col0, int col1, Rectangle clip)
        {
            if (clip.Width <= 0 || clip.Height <= 0) return;
            GraphicsState state = g.Save();
            g.SetClip(clip);
            for (int r = row0; r < row1; r++)
            {
                Row row = m_Rows[r];
                if (!row.Visible || row.Height <= 0) continue;
                int y = RowY(r);
                if (y >= clip.Bottom) break;
                if (y + row.Height <= clip.Top) continue;
                bool merging = AllowMerging != AllowMergingEnum.None && row.AllowMerging;
                for (int c = col0; c < col1; c++)
                {
                    if (!m_Cols[c].Visible) continue;
                    int last = c;
                    object data = GetData(r, c);
                    while (merging && data != null)
                    {
                        int next = last + 1;
                        while (next < col1 && !m_Cols[next].Visible) next++;
                        if (next >= col1 || !data.Equals(GetData(r, next))) break;
                        last = next;
                    }
                    int x = ColX(c);
                    var bounds = new Rectangle(x, y, ColX(last) + m_Cols[last].Width - x, row.Height);
                    if (bounds.Width > 0 && bounds.IntersectsWith(clip)) PaintCellWithEvents(g, r, c, bounds);
                    c = last;
                }
            }
            g.Restore(state);
        }

        private void PaintCellWithEvents(Graphics g, int row, int col, Rectangle bounds)
        {
            CellStyle style = GetCellStyleDisplay(row, col);
            bool scrollingCell = row >= m_Rows.Fixed && col >= m_Cols.Fixed;
            bool cursor = IsCellCursor(row, col);
            if (scrollingCell && cursor) m_Styles[CellStyleEnum.Focus].OverlayOnto(style);
            else if (scrollingCell && HighLight == HighLightEnum.Always && InSelection(row, col)) m_Styles[CellStyleEnum.Highlight].OverlayOnto(style);
            string text = Convert.ToString(GetData(row, col), CultureInfo.CurrentCulture);
            Image image = GetCellImage(row, col);
            bool drawn = false;
            if (DrawMode == DrawModeEnum.OwnerDraw)
            {
                var args = new OwnerDrawCellEventArgs(this, g, row, col, bounds, style, text, image);
                OwnerDrawCell?.Invoke(this, args);
                drawn = args.Drawn;
                text = args.Text; image = args.Image;
            }
            if (!drawn) PaintCell(g, row, col, bounds, style, text, image, DrawCellFlags.All);
            if (scrollingCell && cursor && FocusRect == FocusRectEnum.Inset)
                ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(ContentArea(bounds, style), 1, 1));
        }

        /// <summary>The part of a cell inside its border and margins.</summary>
        internal static Rectangle ContentArea(Rectangle bounds, CellStyle style)
        {
            CellBorder border = style.Border;
            int width = border.Style == BorderStyleEnum.None ? 0 : border.Width;
            int right = border.Direction == BorderDirEnum.Horizontal ? 0 : width;
            int bottom = border.Direction == BorderDirEnum.Vertical ? 0 : width;
            return Rectangle.FromLTRB(bounds.Left + style.Margins.Left, bounds.Top + style.Margins.Top,
                                      bounds.Right - right - style.Margins.Right, bounds.Bottom - bottom - style.Margins.Bottom);
        }

        /// <summary>Paints the chosen parts of a cell: background, border (right and/or bottom line) and content.</summary>
        internal void PaintCell(Graphics g, int row, int col, Rectangle bounds, CellStyle style, string text, Image image, DrawCellFlags flags)
        {
            if ((flags & DrawCellFlags.Background) != 0)
                using (var brush = new SolidBrush(style.BackColor)) g.FillRectangle(brush, bounds);

            CellBorder border = style.Border;
            int width = border.Style == BorderStyleEnum.None ? 0 : border.Width;
            if ((flags & DrawCellFlags.Border) != 0 && width > 0)
                using (var brush = new SolidBrush(border.Color))
                {
                    if (border.Direction != BorderDirEnum.Horizontal) g.FillRectangle(brush, bounds.Right - width, bounds.Top, width, bounds.Height);
                    if (border.Direction != BorderDirEnum.Vertical) g.FillRectangle(brush, bounds.Left, bounds.Bottom - width, bounds.Width, width);
                }

            if ((flags & DrawCellFlags.Content) == 0 || style.Display == DisplayEnum.None) return;
            Rectangle area = ContentArea(bounds, style);
            if (area.Width <= 0 || area.Height <= 0) return;
            GraphicsState state = g.Save();
            g.IntersectClip(area);

            if (style.ComboList == "...")
            {
                var button = new Rectangle(area.Right - Math.Min(CELL_BUTTON_WIDTH, area.Width), area.Y, Math.Min(CELL_BUTTON_WIDTH, area.Width), area.Height);
                ControlPaint.DrawButton(g, button, ButtonState.Normal);
                using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
                    g.DrawString("...", style.Font, SystemBrushes.ControlText, button, format);
                area.Width -= button.Width;
            }

            object data = row >= 0 && row < m_Rows.Count && col >= 0 && col < m_Cols.Count ? GetData(row, col) : null;
            if (style.DataType == typeof(bool) && data is bool)
            {
                Rectangle box = Align(new Size(13, 13), area, (int)style.ImageAlign);
                ControlPaint.DrawCheckBox(g, box, (bool)data ? ButtonState.Checked | ButtonState.Flat : ButtonState.Flat);
                g.Restore(state);
                return;
            }

            if (image != null && style.Display != DisplayEnum.TextOnly)
            {
                Rectangle place = Align(image.Size, area, (int)style.ImageAlign);
                g.DrawImage(image, place);
                int used = image.Width + style.ImageSpacing;
                int horizontal = (int)style.ImageAlign / 3;
                if (horizontal == 0) area = Rectangle.FromLTRB(area.Left + used, area.Top, area.Right, area.Bottom);
                else if (horizontal == 2) area.Width -= used;
            }

            if (style.Display != DisplayEnum.ImageOnly && !string.IsNullOrEmpty(text) && area.Width > 0)
            {
                int align = (int)style.TextAlign;
                int horizontal = align / 3;
                if (horizontal == 3) horizontal = IsNumber(data) ? 2 : 0;   // General: numbers right, text left
                using (var format = new StringFormat(StringFormatFlags.NoWrap))
                using (var brush = new SolidBrush(style.ForeColor))
                {
                    format.Alignment = (StringAlignment)horizontal;
                    format.LineAlignment = (StringAlignment)(align % 3);
                    format.Trimming = style.Trimming;
                    g.DrawString(text, style.Font, brush, area, format);
                }
            }
            g.Restore(state);
        }

        /// <summary>
        /// Places a size in an area. <paramref name="align"/> is a TextAlignEnum or ImageAlignEnum
        /// value: divided by 3 it gives left, center, right; modulo 3 top, center, bottom.
        /// </summary>
        private static Rectangle Align(Size size, Rectangle area, int align)
        {
            int horizontal = Math.Min(align / 3, 2), vertical = align % 3;
            int x = area.X + (area.Width - size.Width) * horizontal / 2;
            int y = area.Y + (area.Height - size.Height) * vertical / 2;
            return new Rectangle(x, y, size.Width, size.Height);
        }

        private static bool IsNumber(object data)
        {
            if (data == null) return false;
            TypeCode code = Type.GetTypeCode(data.GetType());
            return code >= TypeCode.SByte && code <= TypeCode.Decimal;
        }
    }
}
