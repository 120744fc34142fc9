/*
 * Shows a borderless pop-up form with a grid of trend colors, five per row, where each cell is
 * painted in one color and holds "*". The constructor that takes a parent grid preselects the
 * color whose name matches the parent cell's fore color. It also places the pop-up just below that
 * cell in screen coordinates. The parameterless constructor preselects the first color and leaves
 * placement to the caller. A click, Enter, Tab, Left, Right or loss of activation all go through
 * Accept, which passes the current cell to the overridable SaveSelectionToFlexGrid, records its
 * color for GetActColor and closes the form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using C1.Win.C1FlexGrid;

namespace RENLENIX.PrivateFunction.Trending.Core
{
	/// <summary>
	/// Summary description for CColorTable.
	/// </summary>
	public class CColorDropDown : System.Windows.Forms.Form 
	{
		/// <summary> : Column count for color table</summary>
		protected const int MAX_COLS = 5, MAX_ROWS = 10;

		// ========================================
		// common members
		// ========================================
		/// <summary> : Active row and column</summary>
		protected int m_Row, m_Col;
		/// <summary> : Back reference of caller</summary>
		protected C1.Win.C1FlexGrid.C1FlexGrid m_ParentFlex;

		/// <summary> : Tool tip used for showing color name</summary>
		protected System.Windows.Forms.ToolTip m_ToolTip;

		// --------------------------------------
		/// <summary> : Required by C# designer (loader stuff)</summary>
		protected System.ComponentModel.IContainer components;
		/// <summary> : Interactive color grid</summary>
		protected C1.Win.C1FlexGrid.C1FlexGrid m_Flex;
		/// <summary> : List of trend colors</summary>
		protected CTrendColors m_TrendColors;
		/// <summary> : Currently selected color</summary>
		protected Color m_ActColor;
		//-----------------------------------------------------------------------
		public CColorDropDown(C1.Win.C1FlexGrid.C1FlexGrid grid, int row, int col) 
		{
			// ---------------------------
			m_TrendColors = new CTrendColors();
			
			// ---------------------------
			m_ParentFlex = grid;
			// Row and column of the parent cell; both are read again below for its style and its
			// screen rectangle.
			m_Row = row;
			m_Col = col;
			

			// ---------------------------
			m_Flex = new C1.Win.C1FlexGrid.C1FlexGrid();
			// Layout properties are set between BeginInit and EndInit; rows and cells are filled
			// only after EndInit.
			m_Flex.BeginInit();
			m_Flex.Dock = System.Windows.Forms.DockStyle.Fill;
			m_Flex.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.FixedSingle;
			m_Flex.SelectionMode = SelectionModeEnum.Cell;
			m_Flex.FocusRect = FocusRectEnum.Inset;
			m_Flex.AllowEditing = false;
			m_Flex.AutoSearch = AutoSearchEnum.FromCursor;
			// With no fixed column, grid column 0 already holds a color, so column indices match
			// positions within each row of five.
			m_Flex.Cols.Fixed = 0;
			m_Flex.KeyActionTab = KeyActionEnum.MoveDown;
			m_Flex.TabIndex = 0;
			m_Flex.Font = grid.Font; // same font as parent grid

			m_Flex.EndInit();

			// Starts with no rows; the loop adds one row for every five colors, so the 20 listed
			// colors give rows 0 to 3.
			m_Flex.Rows.Count = 0;
			m_Flex.Cols.Count = MAX_COLS;

			int minRows;

			// ---------------------------
			// color of the parent cell
			CellStyle cs = m_ParentFlex.GetCellStyle(m_Row, m_Col);
			// Preselection compares the Name strings, not the ARGB values as SetActColor does.
			string colorName = cs.ForeColor.Name;

			// ---------------------------
			// init rows, cols
			CellRange crn;
			int col_n = 0;
			int n_color=0;

			foreach(Color aColor in m_TrendColors)
			{
				// A new row starts at each multiple of MAX_COLS, so color index 7 lands in row 1,
				// column 2 because 7 = 1*5 + 2.
				if(n_color % MAX_COLS == 0)
				{
					m_Flex.Rows.Count++;
					col_n = 0;
				}

				string Col_No = "Trend_" + aColor.Name;
				// Each color gets its own named style whose BackColor paints the cell; MouseMove
				// and Accept later read the color back from the cell's style.
				cs = m_Flex.Styles.Add(Col_No);
				cs.BackColor = aColor;

				crn = m_Flex.GetCellRange(m_Flex.Rows.Count-1, col_n);
				crn.Style = cs;
				// The cell text is always "*"; the color itself lives only in the style.
				m_Flex[m_Flex.Rows.Count-1, col_n] = "*";
				// If a name occurs twice (Gray is at index 7 and 14), the later Select runs last,
				// so the cell in row 2, column 4 ends up selected.
				if(colorName == aColor.Name)
					m_Flex.Select(m_Flex.Rows.Count - 1, col_n);

				col_n++;
				// ------------------------
				n_color++; 
			}
			
			// ---------------------------
			this.Controls.Add(m_Flex);
			this.FormBorderStyle = FormBorderStyle.None;
			this.StartPosition = FormStartPosition.Manual;
			this.ShowInTaskbar = false;

			// ---------------------------
			// auto size flex and control
			// location	
			Rectangle rect = grid.GetCellRect(row, col, true);
			// The cell rectangle is relative to the parent grid; converting it to the screen lets
			// the Manual start position put the pop-up's top-left corner at the cell's bottom-left
			// corner.
			rect = grid.RectangleToScreen(rect);
			this.Location = new Point(rect.Left, rect.Bottom);
			m_Flex.AutoSizeCols();

			// ---------------------------
			// auto size to content
			minRows = Math.Min (MAX_ROWS, m_Flex.Rows.Count);
			int lastCol = m_Flex.Cols.Count - 1;		
			// The right edge of the last column equals the width of all five columns after
			// AutoSizeCols; 2 is added for the border.
			int newWidth = m_Flex.Cols[lastCol].Right + 2; // grid border widths
			int newHeight = minRows * m_Flex.Rows.DefaultSize + 2;
			// Rows beyond MAX_ROWS scroll, so room for a vertical scroll bar is added. With 20
			// colors there are 4 rows, minRows is 4 and nothing is added.
			if (minRows < m_Flex.Rows.Count) 
				newWidth += 	System.Windows.Forms.SystemInformation.VerticalScrollBarWidth;
			this.ClientSize = new Size(newWidth , newHeight);
			
			// ---------------------------
			// event handlers
			this.Deactivate += new System.EventHandler(this.m_Flex_Click);
			// Deactivate is routed to the same handler as a click, so activating another window
			// accepts the current cell instead of cancelling.
			m_Flex.Click += new System.EventHandler(this.m_Flex_Click);
			m_Flex.KeyDown += new System.Windows.Forms.KeyEventHandler(this.m_Flex_KeyDown);
			m_Flex.MouseMove += new System.Windows.Forms.MouseEventHandler(this.m_Flex_MouseMove);
			// MouseMove uses this tool tip to show the name of the color under the cursor.
			m_ToolTip = new System.Windows.Forms.ToolTip();

		}	// constructor

		//-----------------------------------------------------------------------
		public CColorDropDown() 
		{
			// ---------------------------
			m_TrendColors = new CTrendColors();
			
			// ---------------------------
			m_Flex = new C1.Win.C1FlexGrid.C1FlexGrid();
			// Same grid setup as the other constructor, except that the font stays at the grid
			// default because there is no parent grid.
			m_Flex.BeginInit();
			m_Flex.Dock = System.Windows.Forms.DockStyle.Fill;
			m_Flex.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.FixedSingle;
			m_Flex.SelectionMode = SelectionModeEnum.Cell;
			m_Flex.FocusRect = FocusRectEnum.Inset;
			m_Flex.AllowEditing = false;
			m_Flex.AutoSearch = AutoSearchEnum.FromCursor;
			m_Flex.Cols.Fixed = 0;
			m_Flex.KeyActionTab = KeyActionEnum.MoveDown;
			m_Flex.TabIndex = 0;
			m_Flex.EndInit();

			m_Flex.Rows.Count = 0;
			m_Flex.Cols.Count = MAX_COLS;

			// remember actual color
			m_ActColor = (Color)m_TrendColors[0];
			int minRows;

			// ---------------------------
			// init rows, cols
			CellRange crn;
			CellStyle cs;
			int col_n = 0;
			int n_color=0;
			// Preselects the cell whose name equals m_ActColor, which was just set to the first
			// list color, so the pop-up starts at row 0, column 0.
			foreach(Color aColor in m_TrendColors)
			{
				if(n_color % MAX_COLS == 0)
				{
					m_Flex.Rows.Count++;
					col_n = 0;
				}

				string Col_No = "Trend_" + aColor.Name;
				cs = m_Flex.Styles.Add(Col_No);
				cs.BackColor = aColor;

				crn = m_Flex.GetCellRange(m_Flex.Rows.Count-1, col_n);
				crn.Style = cs;
				m_Flex[m_Flex.Rows.Count-1, col_n] = "*";
				if(m_ActColor.Name == aColor.Name)
					m_Flex.Select(m_Flex.Rows.Count - 1, col_n);

				col_n++;
				// ------------------------
				n_color++; 
			}
			
			// ---------------------------
			this.Controls.Add(m_Flex);
			// No Location is computed here; with the Manual start position the caller has to place
			// the form.
			this.FormBorderStyle = FormBorderStyle.None;
			this.StartPosition = FormStartPosition.Manual;
			this.ShowInTaskbar = false;

			// ---------------------------
			// auto size flex and control
			m_Flex.AutoSizeCols();


			// ---------------------------
			// auto size to content
			minRows = Math.Min (MAX_ROWS, m_Flex.Rows.Count);
			int lastCol = m_Flex.Cols.Count - 1;		
			int newWidth = m_Flex.Cols[lastCol].Right + 2; // grid border widths
			int newHeight = minRows * m_Flex.Rows.DefaultSize + 2;
			if (minRows < m_Flex.Rows.Count) 
				newWidth += 	System.Windows.Forms.SystemInformation.VerticalScrollBarWidth;
			this.ClientSize = new Size(newWidth , newHeight);
			
			// ---------------------------
			// event handlers
			this.Deactivate += new System.EventHandler(this.m_Flex_Click);
			m_Flex.Click += new System.EventHandler(this.m_Flex_Click);
			m_Flex.KeyDown += new System.Windows.Forms.KeyEventHandler(this.m_Flex_KeyDown);
			m_Flex.MouseMove += new System.Windows.Forms.MouseEventHandler(this.m_Flex_MouseMove);
			m_ToolTip = new System.Windows.Forms.ToolTip();


		}	// constructor
		//------------------------------------------------------------------------
		//***********************************************************************
		//------------------------------------------------------------------------
		// event handlers
		private void m_Flex_Click(object sender, System.EventArgs e) 
		{
			// ------------
			Accept();
		} // m_Flex_Click
		//------------------------------------------------------------------------
		private void m_Flex_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e) 
		{
			// Only these keys are acted on; all others keep the grid's own behaviour.
			switch (e.KeyCode) 
			{
				case Keys.Down:
					// Down with no current row moves to row 0, but only when the grid has more
					// than one row.
					if (m_Flex.Row < 0 && m_Flex.Rows.Count > 1)
						m_Flex.Row = 0;
					break;

				case Keys.Escape:
					e.Handled = true;
					// Clearing the row before Close means any Accept that runs afterwards finds no
					// row and saves nothing.
					m_Flex.Row = -1;
					Close();
					break;

				case Keys.Enter:
				case Keys.Tab:
				case Keys.Left:
				case Keys.Right:
					// Handled stops the grid from also processing these keys before the pop-up
					// closes.
					e.Handled = true;
					Accept();
					break;
			}
		} // m_Flex_KeyDown
		//------------------------------------------------------------------------
		private void m_Flex_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e) 
		{
			// ------------
			string colorName = "";

			HitTestInfo hit = m_Flex.HitTest(e.X, e.Y);
			// Cells past the last color have no color. The flat index row*5+column is checked
			// against the list size, so with 18 colors cell (3,3) gives 18 and is skipped.
			if (hit.Row * MAX_COLS + hit.Column >= m_TrendColors.Count)
				return;

			// Outside any cell HitTest gives negative indices, so the name stays empty and the
			// tool tip is cleared.
			if (hit.Column >= 0 && hit.Row >= 0)
			{
				CellStyle cs = m_Flex.GetCellStyle(hit.Row, hit.Column);
				Color aColor = cs.BackColor;
				colorName = aColor.Name;
			}

			// The tool tip is reset only when its text changes, not on every mouse move.
			if (colorName != m_ToolTip.GetToolTip(m_Flex))
				m_ToolTip.SetToolTip(m_Flex, colorName);
		} // m_Flex_MouseMove
		//------------------------------------------------------------------------
		private void 	Accept() 
		{
			// -------------
			if (m_Flex.Row > -1)
			{
				// Uses the grid's current cell; that cell's style carries the color that becomes
				// the active color.
				CellRange aCellRange = m_Flex.GetCellRange(m_Flex.Row, m_Flex.Col);
				SaveSelectionToFlexGrid(aCellRange);
				// remember actual color
				m_ActColor = aCellRange.Style.BackColor;
			}

			// -------------
			Close();
		} // Accept
		//------------------------------------------------------------------------
		//***********************************************************************
		//------------------------------------------------------------------------
		/// <summary>
		/// Required by C# designer
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.m_ToolTip = new System.Windows.Forms.ToolTip(this.components);
			// 
			//-- CColorTable
			//-- 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(292, 266);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.Name = "CColorDropDown";

		} // InitializeComponent
		//------------------------------------------------------------------------
		//***********************************************************************
		//------------------------------------------------------------------------
		/// <summary>
		/// save current selected color to parent color grid 
		/// - must be overridden
		/// </summary>
		/// <param name="rgSource"></param>
		protected virtual void SaveSelectionToFlexGrid(C1.Win.C1FlexGrid.CellRange rgSource)
		{
		} // SaveSelectionToFlexGrid
		//------------------------------------------------------------------------
		//***********************************************************************
		//------------------------------------------------------------------------
		/// <summary>
		/// Get active color
		/// </summary>
		/// <returns></returns>
		public Color GetActColor()
		{
			// After the parameterless constructor this is the first list color. The parent-grid
			// constructor never sets it, so it stays the default Color until Accept or SetActColor
			// runs.
			return(m_ActColor);
		}
		//------------------------------------------------------------------------
		/// <summary>
		/// Set active color
		/// </summary>
		/// <param name="aColor"></param>
		public void SetActColor(Color aColor)
		{
			// set
			m_ActColor = aColor;
			
			// col_n is the column and cnt_n counts the rows started so far, so the row index is
			// cnt_n - 1.
			int col_n=0;
			int cnt_n=0;

			// mark in grid
			foreach(Color co in m_TrendColors)
			{
				// A new row begins at each multiple of five: item 0 makes cnt_n 1 (row 0) and item
				// 5 makes it 2 (row 1).
				if(col_n % MAX_COLS == 0)
				{
					col_n = 0;
					cnt_n++;
				}

				// Matches on ARGB value, so a color equal in value but named differently still
				// selects. For Gray both cells match and the later one, row 2, column 4, stays
				// selected; if nothing matches, the selection is left unchanged.
				if(aColor.ToArgb() == co.ToArgb())
				{
					m_Flex.Select(cnt_n -1, col_n );
				}
				col_n++; 
			}
		} // SetActColor
	}	// class CColorDropDown
}		// namespace
