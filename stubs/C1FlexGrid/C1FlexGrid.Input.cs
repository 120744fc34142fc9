// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: mouse and
// keyboard. A press raises BeforeMouseDown, then moves the cursor to the cell, clicks a cell
// button ("..." ComboList, CellButtonClick), toggles a check box cell or starts editing a cell
// that already had the cursor (or has a list); the header's column edges resize columns
// (AfterResizeColumn), a double click on an edge fits the column. Keys move the cursor, F2 and
// Enter start editing, typing starts editing or, with AutoSearch, searches the cursor column.

using System;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public partial class C1FlexGrid
    {
        private void UpdateMouseCell(int x, int y)
        {
            m_MouseRow = RowAt(y);
            m_MouseCol = ColAt(x);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            UpdateMouseCell(e.X, e.Y);
            BeforeMouseDown?.Invoke(this, new BeforeMouseDownEventArgs(e.X, e.Y));
            if (m_EditRow == null && CanFocus && !Focused) Focus();
            if (e.Button == MouseButtons.Left)
            {
                int resizeCol = ResizeColAt(e.X, e.Y);
                HitTestInfo hit = HitTest(e.X, e.Y);
                if (resizeCol >= 0)
                {
                    m_ResizeCol = resizeCol;
                    m_ResizeStartX = e.X;
                    m_ResizeStartWidth = m_Cols[resizeCol].Width;
                }
                else if (hit.Type == HitTestTypeEnum.Cell)
                    ClickCell(hit.Row, hit.Column, e);
            }
            base.OnMouseDown(e);
        }

        private void ClickCell(int row, int col, MouseEventArgs e)
        {
            bool hadCursor = IsCellCursor(row, col);
            CellStyle style = GetCellStyleDisplay(row, col);
            if (!MoveCursor(row, col, row, col, true) || !IsCellCursor(row, col)) return;
            if (style.ComboList == "..." && CellButtonRect(row, col, style).Contains(e.Location))
                CellButtonClick?.Invoke(this, new RowColEventArgs(row, col));
            else if (m_EditRow == null && (hadCursor || style.DataType == typeof(bool) || (style.ComboList.Length > 0 && style.ComboList != "...")))
                StartEditing(row, col);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            UpdateMouseCell(e.X, e.Y);
            if (m_ResizeCol >= 0)
                m_Cols[m_ResizeCol].Width = Math.Max(0, m_ResizeStartWidth + e.X - m_ResizeStartX);
            else if (e.Button == MouseButtons.None)
                Cursor = ResizeColAt(e.X, e.Y) >= 0 ? Cursors.VSplit : Cursors.Default;
            base.OnMouseMove(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (m_ResizeCol >= 0)
            {
                int col = m_ResizeCol;
                m_ResizeCol = -1;
                if (m_Cols[col].Width != m_ResizeStartWidth)
                {
                    AfterResizeColumn?.Invoke(this, new RowColEventArgs(-1, col));
                    UpdateEditorBounds();
                }
            }
            base.OnMouseUp(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            m_MouseRow = m_MouseCol = -1;
            base.OnMouseLeave(e);
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            var point = PointToClient(MousePosition);
            int resizeCol = ResizeColAt(point.X, point.Y);
            HitTestInfo hit = HitTest(point.X, point.Y);
            if (resizeCol >= 0) AutoSizeCol(resizeCol);
            else if (hit.Type == HitTestTypeEnum.Cell && m_EditRow == null && IsCellCursor(hit.Row, hit.Column)) StartEditing(hit.Row, hit.Column);
            base.OnDoubleClick(e);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right:
                case Keys.Enter: case Keys.Escape: case Keys.F2:
                    return true;
                case Keys.Tab:
                    return KeyActionTab != KeyActionEnum.None;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled) return;
            switch (e.KeyCode)
            {
                case Keys.F2:
                // In this stub Enter starts editing like F2, whereas the ComponentOne grid by
                // default moves the cursor down on Enter (KeyActionEnter is MoveDown) and starts
                // editing with F2.
                case Keys.Enter:
                    e.Handled = m_Row >= 0 && m_Col >= 0 && StartEditing();
                    break;
                case Keys.Space:
                    if (m_Row >= 0 && m_Col >= 0 && GetCellStyleDisplay(m_Row, m_Col).DataType == typeof(bool))
                        e.Handled = StartEditing();
                    break;
                default:
                    e.Handled = NavigationKey(e.KeyCode, e.Shift);
                    break;
            }
        }

        /// <summary>Arrows move the cursor to the next visible cell; Tab does what KeyActionTab says.</summary>
        private bool NavigationKey(Keys key, bool shift)
        {
            switch (key)
            {
                case Keys.Up: MoveBy(-1, 0); return true;
                case Keys.Down: MoveBy(1, 0); return true;
                case Keys.Left: MoveBy(0, -1); return true;
                case Keys.Right: MoveBy(0, 1); return true;
                case Keys.Tab:
                    // This stub acts on MoveDown alone; MoveAcross and MoveAcrossOut, which in the
                    // ComponentOne grid move the cursor across to the next column, return false
                    // here, so Tab stays unhandled.
                    if (KeyActionTab != KeyActionEnum.MoveDown) return false;
                    MoveBy(shift ? -1 : 1, 0);
                    return true;
            }
            return false;
        }

        private void MoveBy(int rowStep, int colStep)
        {
            int row = Next(m_Row, rowStep, m_Rows.Fixed, m_Rows.Count, i => m_Rows[i].Visible);
            int col = Next(m_Col, colStep, m_Cols.Fixed, m_Cols.Count, i => m_Cols[i].Visible);
            if (row >= 0 && col >= 0) MoveCursor(row, col, row, col, true);
        }

        /// <summary>The next visible index from <paramref name="start"/> in the step's direction, staying put at the ends.</summary>
        private static int Next(int start, int step, int first, int count, Func<int, bool> visible)
        {
            if (start < first)
            {
                for (int i = first; i < count; i++) if (visible(i)) return i;
                return -1;
            }
            for (int i = start + step; step != 0 && i >= first && i < count; i += step)
                if (visible(i)) return i;
            return start;
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            if (e.Handled || e.KeyChar < ' ' || m_Col < 0) return;
            // This stub searches only for FromCursor; FromTop, which in the ComponentOne grid
            // searches from the first scrollable row, falls through to the branch below and starts
            // an edit instead.
            if (AutoSearch == AutoSearchEnum.FromCursor)
            {
                e.Handled = true;
                if (DateTime.Now - m_SearchTime > TimeSpan.FromSeconds(1)) m_SearchText = "";
                m_SearchTime = DateTime.Now;
                m_SearchText += e.KeyChar;
                int count = m_Rows.Count - m_Rows.Fixed;
                int start = Math.Max(m_Row, m_Rows.Fixed);
                for (int i = 0; i < count; i++)
                {
                    int row = m_Rows.Fixed + (start - m_Rows.Fixed + i) % count;
                    string text = Convert.ToString(GetData(row, m_Col), CultureInfo.CurrentCulture);
                    if (m_Rows[row].Visible && text.StartsWith(m_SearchText, StringComparison.CurrentCultureIgnoreCase))
                    {
                        MoveCursor(row, m_Col, row, m_Col, true);
                        break;
                    }
                }
            }
            else if (m_Row >= 0 && m_EditRow == null && StartEditing() && m_Editor is TextEditor)
            {
                e.Handled = true;
                var editor = (TextEditor)m_Editor;
                editor.Text = e.KeyChar.ToString();
                editor.SelectionStart = editor.Text.Length;
            }
        }
    }
}
