// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: rows,
// columns and their collections. A row keeps the cells (data, image, own style, user data) keyed
// by column, so cells follow their row and column when either is moved or sorted. Positions
// (Top, Left) are in grid coordinates: without scrolling, over the visible rows and columns.

using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace C1.Win.C1FlexGrid
{
    internal sealed class Cell
    {
        public object Data;
        public Image Image;
        public CellStyle Style;
        public object UserData;
    }

    /// <summary>What rows and columns share.</summary>
    public abstract class RowCol
    {
        internal readonly C1FlexGrid m_Grid;
        internal int m_Index = -1;
        private bool m_Visible = true;
        internal CellStyle m_Style;

        internal RowCol(C1FlexGrid grid) { m_Grid = grid; }

        /// <summary>Position in its collection; -1 once removed.</summary>
        public int Index { get { return m_Index; } }

        public bool Visible
        {
            get { return m_Visible; }
            set { if (m_Visible != value) { m_Visible = value; m_Grid.StructureChanged(); } }
        }

        public object UserData { get; set; }
        public bool AllowEditing { get; set; } = true;
        public bool AllowResizing { get; set; } = true;
        public bool AllowMerging { get; set; }

        /// <summary>The own style, created when there is none.</summary>
        public CellStyle StyleNew
        {
            get { return m_Style ?? (m_Style = m_Grid.Styles.CreateUnnamed()); }
        }

        /// <summary>The style the row or column is shown in (Normal or Fixed with the own style over it).</summary>
        public CellStyle StyleDisplay
        {
            get
            {
                CellStyle display = (IsFixed ? m_Grid.Styles.Fixed : m_Grid.Styles.Normal).Resolved();
                m_Style?.OverlayOnto(display);
                return display;
            }
        }

        internal abstract bool IsFixed { get; }
    }

    public class Row : RowCol
    {
        internal readonly Dictionary<Column, Cell> m_Cells = new Dictionary<Column, Cell>();
        private int m_Height = -1;

        internal Row(C1FlexGrid grid) : base(grid) { }

        internal override bool IsFixed { get { return Index >= 0 && Index < m_Grid.Rows.Fixed; } }

        /// <summary>Height in pixels; Rows.DefaultSize until set (a negative value returns to it).</summary>
        public int Height
        {
            get { return m_Height < 0 ? m_Grid.Rows.DefaultSize : m_Height; }
            set { if (m_Height != value) { m_Height = value; m_Grid.StructureChanged(); } }
        }

        public int Top { get { return m_Grid.RowTop(Index); } }
        public int Bottom { get { return Top + (Visible ? Height : 0); } }

        public object this[int col]
        {
            get { return m_Grid[Index, col]; }
            set { m_Grid[Index, col] = value; }
        }

        public object this[string colName]
        {
            get { return m_Grid[Index, colName]; }
            set { m_Grid[Index, colName] = value; }
        }

        /// <summary>Moves the row to the given position.</summary>
        public void Move(int index) { m_Grid.Rows.MoveRow(this, index); }

        /// <summary>The row seen as a node of the grid's outline.</summary>
        public Node Node { get { return new Node(this); } }

        internal Cell GetCell(Column col, bool create)
        {
            Cell cell;
            if (!m_Cells.TryGetValue(col, out cell) && create)
                m_Cells.Add(col, cell = new Cell());
            return cell;
        }
    }

    /// <summary>A row as a node of the outline; the grid builds no outline levels, so each node stands for its own row.</summary>
    public class Node
    {
        internal Node(Row row) { Row = row; }
        public Row Row { get; }
    }

    public class Column : RowCol
    {
        private int m_Width = -1;
        private string m_Name = "";

        internal Column(C1FlexGrid grid) : base(grid) { }

        internal override bool IsFixed { get { return Index >= 0 && Index < m_Grid.Cols.Fixed; } }

        /// <summary>The name by which Cols(name) and the grid's (row, name) indexer find the column.</summary>
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value ?? ""; }
        }

        /// <summary>The text of the column's cell in row 0.</summary>
        public string Caption
        {
            get { return m_Grid.Rows.Count > 0 ? Convert.ToString(this[0]) : ""; }
            set { if (m_Grid.Rows.Count > 0) this[0] = value; }
        }

        /// <summary>Width in pixels; Cols.DefaultSize until set (a negative value returns to it).</summary>
        public int Width
        {
            get { return m_Width < 0 ? m_Grid.Cols.DefaultSize : m_Width; }
            set { if (m_Width != value) { m_Width = value; m_Grid.StructureChanged(); } }
        }

        /// <summary>The width the column is shown with.</summary>
        public int WidthDisplay
        {
            get { return Width; }
            set { Width = value; }
        }

        public int Left { get { return m_Grid.ColLeft(Index); } }
        public int Right { get { return Left + (Visible ? Width : 0); } }

        public object this[int row]
        {
            get { return m_Grid[row, Index]; }
            set { m_Grid[row, Index] = value; }
        }
    }

    public class RowCollection : IEnumerable
    {
        private readonly C1FlexGrid m_Grid;
        internal readonly List<Row> m_List = new List<Row>();
        private int m_Fixed = 1, m_Frozen, m_DefaultSize;

        internal RowCollection(C1FlexGrid grid, int defaultSize) { m_Grid = grid; m_DefaultSize = defaultSize; }

        public Row this[int index] { get { return m_List[index]; } }

        /// <summary>Number of rows; rows are added at or removed from the end. Fixed shrinks with it.</summary>
        public int Count
        {
            get { return m_List.Count; }
            set
            {
                if (value < 0) value = 0;
                while (m_List.Count < value) m_List.Add(new Row(m_Grid));
                if (m_List.Count > value) RemoveRange(value, m_List.Count - value);
                if (m_Fixed > value) m_Fixed = value;
                Changed();
            }
        }

        /// <summary>Leading rows that keep their place and the Fixed style (header rows).</summary>
        public int Fixed
        {
            get { return m_Fixed; }
            set { m_Fixed = Math.Max(0, value); if (m_Fixed > Count) Count = m_Fixed; Changed(); }
        }

        /// <summary>Rows after the fixed ones that keep their place while scrolling.</summary>
        public int Frozen
        {
            get { return m_Frozen; }
            set { m_Frozen = Math.Max(0, value); Changed(); }
        }

        /// <summary>Height of a row whose Height was not set.</summary>
        public int DefaultSize
        {
            get { return m_DefaultSize; }
            set { m_DefaultSize = value; Changed(); }
        }

        public Row Add()
        {
            var row = new Row(m_Grid);
            m_List.Add(row);
            Changed();
            return row;
        }

        public void RemoveRange(int index, int count)
        {
            for (int i = index; i < index + count; i++) m_List[i].m_Index = -1;
            m_List.RemoveRange(index, count);
            Changed();
        }

        internal void MoveRow(Row row, int index)
        {
            m_List.Remove(row);
            m_List.Insert(Math.Max(0, Math.Min(index, m_List.Count)), row);
            Changed();
        }

        internal void Changed()
        {
            for (int i = 0; i < m_List.Count; i++) m_List[i].m_Index = i;
            m_Grid.StructureChanged();
        }

        public IEnumerator GetEnumerator() { return m_List.ToArray().GetEnumerator(); }
    }

    public class ColumnCollection : IEnumerable
    {
        private readonly C1FlexGrid m_Grid;
        internal readonly List<Column> m_List = new List<Column>();
        private int m_Fixed = 1, m_DefaultSize = 85;

        internal ColumnCollection(C1FlexGrid grid) { m_Grid = grid; }

        public Column this[int index] { get { return m_List[index]; } }

        /// <summary>The column of that name (ordinal comparison).</summary>
        public Column this[string name]
        {
            get
            {
                foreach (Column col in m_List)
                    if (col.Name == name) return col;
                throw new ArgumentException("The grid has no column named '" + name + "'.", nameof(name));
            }
        }

        public int Count
        {
            get { return m_List.Count; }
            set
            {
                if (value < 0) value = 0;
                while (m_List.Count < value) m_List.Add(new Column(m_Grid));
                while (m_List.Count > value) Remove(m_List.Count - 1);
                if (m_Fixed > value) m_Fixed = value;
                Changed();
            }
        }

        /// <summary>Leading columns that keep their place and the Fixed style (row headers).</summary>
        public int Fixed
        {
            get { return m_Fixed; }
            set { m_Fixed = Math.Max(0, value); if (m_Fixed > Count) Count = m_Fixed; Changed(); }
        }

        /// <summary>Width of a column whose Width was not set.</summary>
        public int DefaultSize
        {
            get { return m_DefaultSize; }
            set { m_DefaultSize = value; Changed(); }
        }

        public Column Add()
        {
            var col = new Column(m_Grid);
            m_List.Add(col);
            Changed();
            return col;
        }

        /// <summary>Moves the column at <paramref name="from"/> to position <paramref name="to"/>; its cells go with it.</summary>
        public void Move(int from, int to)
        {
            Column col = m_List[from];
            m_List.RemoveAt(from);
            m_List.Insert(Math.Max(0, Math.Min(to, m_List.Count)), col);
            Changed();
        }

        private void Remove(int index)
        {
            Column col = m_List[index];
            foreach (Row row in m_Grid.Rows.m_List) row.m_Cells.Remove(col);
            col.m_Index = -1;
            m_List.RemoveAt(index);
        }

        internal void Changed()
        {
            for (int i = 0; i < m_List.Count; i++) m_List[i].m_Index = i;
            m_Grid.StructureChanged();
        }

        public IEnumerator GetEnumerator() { return m_List.ToArray().GetEnumerator(); }
    }

    /// <summary>The outline settings: the column that would show the outline and its line colour (kept, no outline is drawn).</summary>
    public class GridTree
    {
        public int Column { get; set; } = -1;
        public Color LineColor { get; set; } = SystemColors.ControlDark;
    }
}
