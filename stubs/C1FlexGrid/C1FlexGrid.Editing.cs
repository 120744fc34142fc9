// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: editing
// through IC1EmbeddedEditor. StartEditing moves the cursor to the cell, raises BeforeEdit and
// StartEdit (where the code may set Editor), places the editor in the grid and initializes it;
// without an editor from the code, a check box cell is toggled, a cell with a ComboList of items
// gets a list and any other cell a text box, both implementing IC1EmbeddedEditor as well.
// FinishEditing asks the editor whether its value is valid, raises ValidateEdit, stores the
// editor's value (a null value leaves the cell as it is), hides the editor and raises AfterEdit.

using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using C1.Win;

namespace C1.Win.C1FlexGrid
{
    public partial class C1FlexGrid
    {
        private Control m_Editor;
        private Row m_EditRow;
        private Column m_EditCol;
        private bool m_Finishing;
        private TextEditor m_TextEditor;
        private ListEditor m_ListEditor;

        /// <summary>The control editing the current cell, null while no cell is edited. A StartEdit handler sets it.</summary>
        public Control Editor
        {
            get { return m_Editor; }
            set { m_Editor = value; }
        }

        private bool IsEditCell(int row, int col)
        {
            return m_EditRow != null && m_EditRow.Index == row && m_EditCol.Index == col;
        }

        public bool StartEditing() { return StartEditing(m_Row, m_Col); }

        public bool StartEditing(int row, int col)
        {
            if (row < m_Rows.Fixed || row >= m_Rows.Count || col < m_Cols.Fixed || col >= m_Cols.Count) return false;
            if (!AllowEditing || !m_Rows[row].AllowEditing || !m_Cols[col].AllowEditing || !m_Rows[row].Visible || !m_Cols[col].Visible) return false;
            if (!FinishEditing(false)) return false;

            // The cursor goes to the cell without BeforeRowColChange/EnterCell: editing is already asked for.
            m_Row = m_RowSel = row; m_Col = m_ColSel = col;
            ShowCell(row, col);
            Invalidate();

            var args = new RowColEventArgs(row, col);
            BeforeEdit?.Invoke(this, args);
            if (args.Cancel) return false;

            CellStyle style = GetCellStyleDisplay(row, col);
            if (style.DataType == typeof(bool))
            {
                object value = GetData(row, col);
                SetData(row, col, !(value is bool && (bool)value));
                AfterEdit?.Invoke(this, new RowColEventArgs(row, col));
                return false;
            }

            m_Editor = null;
            args = new RowColEventArgs(row, col);
            StartEdit?.Invoke(this, args);
            if (args.Cancel) { m_Editor = null; return false; }

            Control editor = m_Editor;
            if (editor == null)
            {
                if (style.ComboList.Length > 0 && style.ComboList != "...")
                {
                    if (m_ListEditor == null) m_ListEditor = new ListEditor(this);
                    m_ListEditor.SetItems(style.ComboList);
                    editor = m_ListEditor;
                }
                else editor = m_TextEditor ?? (m_TextEditor = new TextEditor(this));
                editor.Font = style.Font;
            }
            m_Editor = editor;
            m_EditRow = m_Rows[row];
            m_EditCol = m_Cols[col];
            if (editor.Parent != this) Controls.Add(editor);

            var embedded = editor as IC1EmbeddedEditor;
            object data = GetData(row, col);
            if (embedded != null)
            {
                embedded.C1EditorInitialize(data, new Hashtable());
                embedded.C1EditorUpdateBounds(GetCellRect(row, col));
            }
            else
            {
                editor.Text = Convert.ToString(data);
                editor.Bounds = ContentArea(GetCellRect(row, col), style);
            }
            editor.KeyDown += Editor_KeyDown;
            editor.Leave += Editor_Leave;
            editor.Visible = true;
            editor.BringToFront();
            if (editor.CanFocus) editor.Focus();
            return true;
        }

        public bool FinishEditing() { return FinishEditing(false); }

        /// <summary>Ends the edit; false when the value is refused and editing goes on.</summary>
        public bool FinishEditing(bool cancel)
        {
            if (m_EditRow == null || m_Finishing) return true;
            int row = m_EditRow.Index, col = m_EditCol.Index;
            var embedded = m_Editor as IC1EmbeddedEditor;
            if (!cancel)
            {
                if (embedded != null && !embedded.C1EditorValueIsValid()) return false;
                var args = new ValidateEditEventArgs(row, col);
                ValidateEdit?.Invoke(this, args);
                if (args.Cancel) return false;
            }
            object value = embedded != null ? embedded.C1EditorGetValue() : m_Editor.Text;
            m_Finishing = true;
            try
            {
                bool hadFocus = m_Editor.ContainsFocus;
                CloseEditor();
                if (!cancel)
                {
                    if (value != null) SetData(row, col, value);
                    AfterEdit?.Invoke(this, new RowColEventArgs(row, col));
                }
                if (hadFocus && CanFocus) Focus();
            }
            finally
            {
                m_Finishing = false;
            }
            return true;
        }

        /// <summary>Hides the editor and forgets the edit, storing nothing.</summary>
        private void CloseEditor()
        {
            Control editor = m_Editor;
            m_Editor = null;
            m_EditRow = null;
            m_EditCol = null;
            if (editor == null || editor.IsDisposed) return;
            editor.KeyDown -= Editor_KeyDown;
            editor.Leave -= Editor_Leave;
            editor.Visible = false;
        }

        /// <summary>Tells the editor where its cell now is (after scrolling or a column resize).</summary>
        private void UpdateEditorBounds()
        {
            if (m_EditRow == null) return;
            Rectangle cell = GetCellRect(m_EditRow.Index, m_EditCol.Index);
            var embedded = m_Editor as IC1EmbeddedEditor;
            if (embedded != null) embedded.C1EditorUpdateBounds(cell);
            else m_Editor.Bounds = ContentArea(cell, GetCellStyleDisplay(m_EditRow.Index, m_EditCol.Index));
        }

        /// <summary>Escape cancels the edit; a key the editor calls final ends it, arrows and Tab then move on.</summary>
        private void Editor_KeyDown(object sender, KeyEventArgs e)
        {
            if (!ReferenceEquals(sender, m_Editor)) return;
            if (e.KeyCode == Keys.Escape)
            {
                e.Handled = e.SuppressKeyPress = true;
                FinishEditing(true);
                return;
            }
            var embedded = m_Editor as IC1EmbeddedEditor;
            if (embedded != null && embedded.C1EditorKeyDownFinishEdit(e))
            {
                e.Handled = e.SuppressKeyPress = true;
                if (FinishEditing(false)) NavigationKey(e.KeyCode, e.Shift);
            }
        }

        /// <summary>Focus leaving editor and grid ends the edit.</summary>
        private void Editor_Leave(object sender, EventArgs e)
        {
            if (!IsHandleCreated) return;
            var editor = (Control)sender;
            BeginInvoke(new Action(() =>
            {
                if (ReferenceEquals(editor, m_Editor) && !editor.ContainsFocus && !Focused) FinishEditing(false);
            }));
        }

        /// <summary>The grid's own text editor.</summary>
        private sealed class TextEditor : TextBox, IC1EmbeddedEditor
        {
            private readonly C1FlexGrid m_Grid;

            public TextEditor(C1FlexGrid grid)
            {
                m_Grid = grid;
                BorderStyle = BorderStyle.None;
                AutoSize = false;
                Visible = false;
            }

            public void C1EditorInitialize(object value, IDictionary editorAttributes)
            {
                Text = Convert.ToString(value);
                SelectAll();
            }

            public bool C1EditorValueIsValid() { return true; }
            public object C1EditorGetValue() { return Text; }
            public void C1EditorSetValue(object value) { Text = Convert.ToString(value); }
            public string C1EditorFormat(object value, string mask) { return Convert.ToString(value); }
            public UITypeEditorEditStyle C1EditorGetStyle() { return UITypeEditorEditStyle.None; }

            public bool C1EditorKeyDownFinishEdit(KeyEventArgs e)
            {
                return e.KeyCode == Keys.Enter || e.KeyCode == Keys.Tab || e.KeyCode == Keys.Up || e.KeyCode == Keys.Down;
            }

            public void C1EditorUpdateBounds(Rectangle rc)
            {
                Bounds = ContentArea(rc, m_Grid.GetCellStyleDisplay(m_Grid.Row, m_Grid.Col));
            }
        }

        /// <summary>The grid's own list editor for a ComboList of items ("a|b|c"); choosing an item ends the edit.</summary>
        private sealed class ListEditor : ComboBox, IC1EmbeddedEditor
        {
            private readonly C1FlexGrid m_Grid;

            public ListEditor(C1FlexGrid grid)
            {
                m_Grid = grid;
                DropDownStyle = ComboBoxStyle.DropDownList;
                Visible = false;
            }

            public void SetItems(string comboList)
            {
                Items.Clear();
                foreach (string item in comboList.Split('|'))
                    if (item.Length > 0) Items.Add(item);
            }

            protected override void OnSelectionChangeCommitted(EventArgs e)
            {
                base.OnSelectionChangeCommitted(e);
                if (ReferenceEquals(m_Grid.Editor, this)) m_Grid.FinishEditing(false);
            }

            public void C1EditorInitialize(object value, IDictionary editorAttributes)
            {
                SelectedIndex = Items.IndexOf(Convert.ToString(value));
            }

            public bool C1EditorValueIsValid() { return true; }
            public object C1EditorGetValue() { return SelectedItem != null ? SelectedItem.ToString() : null; }
            public void C1EditorSetValue(object value) { SelectedIndex = Items.IndexOf(Convert.ToString(value)); }
            public string C1EditorFormat(object value, string mask) { return Convert.ToString(value); }
            public UITypeEditorEditStyle C1EditorGetStyle() { return UITypeEditorEditStyle.DropDown; }
            public bool C1EditorKeyDownFinishEdit(KeyEventArgs e) { return e.KeyCode == Keys.Enter || e.KeyCode == Keys.Tab; }

            public void C1EditorUpdateBounds(Rectangle rc)
            {
                Rectangle area = ContentArea(rc, m_Grid.GetCellStyleDisplay(m_Grid.Row, m_Grid.Col));
                Bounds = new Rectangle(area.X, area.Y, area.Width, Height);
            }
        }
    }
}
