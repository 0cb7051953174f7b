// Stand-in for the ComponentOne grid (C1.Win.C1FlexGrid.C1FlexGrid): a control showing the cells through a WinForms
// DataGridView, with the grid's row/column numbering (row 0 = the fixed caption row), the designer ColumnInfo,
// its own in-cell text editor and the events ValidateEdit (before a commit; the handler reads and may change
// Editor.Text, which is what gets stored) and AfterEdit (after it), and AfterRowColChange.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public enum AllowDraggingEnum { None }

    public class RowColEventArgs : EventArgs
    {
        public RowColEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; private set; }
        public int Col { get; private set; }
        public bool Cancel { get; set; }
    }
    public delegate void RowColEventHandler(object sender, RowColEventArgs e);

    public class ValidateEditEventArgs : RowColEventArgs
    {
        public ValidateEditEventArgs(int row, int col) : base(row, col) { }
    }
    public delegate void ValidateEditEventHandler(object sender, ValidateEditEventArgs e);

    public class RangeEventArgs : EventArgs { }
    public delegate void RangeEventHandler(object sender, RangeEventArgs e);

    /// <summary>The display style of a column (writes through to the grid's cells).</summary>
    public class CellStyle
    {
        private readonly DataGridViewCellStyle m_Style;
        internal CellStyle(DataGridViewCellStyle style) { m_Style = style; }
        public Color BackColor { get { return m_Style.BackColor; } set { m_Style.BackColor = value; } }
    }

    public class Column
    {
        internal readonly DataGridViewColumn View;
        internal Column(DataGridViewColumn view) { View = view; AllowEditing = true; }
        /// <summary>The caption row's text; shown at once (Mono's grid does not repaint the header for it).</summary>
        public string Caption
        {
            get { return View.HeaderText; }
            set { View.HeaderText = value; View.DataGridView?.InvalidateColumn(View.Index); }
        }
        /// <summary>Values put in the column's cells (set or typed) are converted to this type.</summary>
        public Type DataType { get { return View.ValueType; } set { View.ValueType = value; } }
        public bool AllowEditing { get; set; }
        public int Width { get { return View.Width; } set { View.Width = value; } }
        public CellStyle StyleDisplay { get { return new CellStyle(View.DefaultCellStyle); } }
    }

    public class ColumnCollection
    {
        internal readonly List<Column> Items = new List<Column>();
        public Column this[int index] { get { return Items[index]; } }
        public int Count { get { return Items.Count; } }
        /// <summary>Leading columns that cannot be edited or selected into.</summary>
        public int Fixed { get; set; }
    }

    public class RowCollection
    {
        private readonly C1FlexGrid m_Grid;
        private int m_DefaultSize = 17;
        internal RowCollection(C1FlexGrid grid) { m_Grid = grid; }
        /// <summary>All rows, the fixed caption row included.</summary>
        public int Count { get { return m_Grid.View.RowCount + Fixed; } set { m_Grid.SetRowCount(value - Fixed); } }
        /// <summary>The caption row: always 1 here.</summary>
        public int Fixed { get { return 1; } }
        public int DefaultSize
        {
            get { return m_DefaultSize; }
            set { m_DefaultSize = value; m_Grid.ApplyRowHeight(); }
        }
    }

    public class C1FlexGrid : UserControl, ISupportInitialize
    {
        internal readonly GridView View;
        private int m_Row = -1, m_Col = -1;
        private TextBox m_Editor;
        private int m_EditRow, m_EditCol;
        private bool m_Editing, m_Finishing, m_Selecting;
        private string m_ColumnInfo = "", m_StyleInfo = "";

        public C1FlexGrid()
        {
            View = new GridView(this)
            {
                Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
                AllowUserToResizeRows = false, RowHeadersVisible = false, MultiSelect = false,
                SelectionMode = DataGridViewSelectionMode.CellSelect, BackgroundColor = SystemColors.AppWorkspace,
                ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            };
            Cols = new ColumnCollection();
            Rows = new RowCollection(this);
            Controls.Add(View);
            View.CurrentCellChanged += (s, e) => { if (!m_Selecting) CursorMoved(); };
            View.CellMouseDown += (s, e) => FinishEditing();
            View.Scroll += (s, e) => FinishEditing();
            View.CellDoubleClick += (s, e) => { if (e.RowIndex >= 0) StartEditing(e.RowIndex + Rows.Fixed, e.ColumnIndex); };
            View.KeyPress += (s, e) => { if (!char.IsControl(e.KeyChar) && StartEditing(Row, Col, e.KeyChar.ToString())) e.Handled = true; };
            View.MouseDown += (s, e) => OnMouseDown(e);
            View.Click += (s, e) => OnClick(e);
            View.DoubleClick += (s, e) => OnDoubleClick(e);
        }

        /// <summary>Raised before a typed value is stored; the handler may change Editor.Text (the text stored) or cancel.</summary>
        public event ValidateEditEventHandler ValidateEdit;
        /// <summary>Raised after a typed value was stored in the cell.</summary>
        public event RowColEventHandler AfterEdit;
        /// <summary>Raised after the cursor cell (Row, Col) changed.</summary>
        public event RangeEventHandler AfterRowColChange;

        public void BeginInit() { }
        public void EndInit() { }

        public RowCollection Rows { get; private set; }
        public ColumnCollection Cols { get; private set; }
        public AllowDraggingEnum AllowDragging { get; set; }
        public ScrollBars ScrollBars { get { return View.ScrollBars; } set { View.ScrollBars = value; } }
        /// <summary>Stretches the last column over the rest of the width.</summary>
        public bool ExtendLastCol { get; set; }
        /// <summary>The designer's named styles; only the font of "Normal" is used.</summary>
        public string StyleInfo
        {
            get { return m_StyleInfo; }
            set
            {
                m_StyleInfo = value ?? "";
                Match f = Regex.Match(m_StyleInfo, @"Normal\{Font:([^;}]*);");
                if (f.Success)
                    try { View.Font = (Font)new FontConverter().ConvertFromInvariantString(f.Groups[1].Value); ApplyRowHeight(); } catch (Exception) { }
            }
        }

        /// <summary>The cursor row (grid numbering: 0 is the caption row), -1 when the grid has no rows.</summary>
        public int Row { get { return m_Row; } }
        public int Col { get { return m_Col; } }

        /// <summary>The text box of the edit in progress, Nothing when no cell is being edited.</summary>
        public Control Editor { get { return m_Editing ? m_Editor : null; } }

        /// <summary>A cell's value (Nothing when empty); row 0 holds the column captions. Values set are converted to
        /// the column's DataType when they can be.</summary>
        public object this[int row, int col]
        {
            get { return row < Rows.Fixed ? Cols[col].Caption : View.Rows[row - Rows.Fixed].Cells[col].Value; }
            set
            {
                if (row < Rows.Fixed) { Cols[col].Caption = Convert.ToString(value); return; }
                View.Rows[row - Rows.Fixed].Cells[col].Value = ToColumnType(value, Cols[col].DataType);
            }
        }

        private static object ToColumnType(object value, Type type)
        {
            if (value == null || value is DBNull) return null;
            if (type == null || type.IsInstanceOfType(value)) return value;
            try { return Convert.ChangeType(value, type, CultureInfo.CurrentCulture); } catch (Exception) { return value; }
        }

        /// <summary>"count,fixed,?,?,?,default width,Columns:i{Width:..;AllowEditing:..;Style:"DataType:..;TextAlign:..;";}\t..."</summary>
        public string ColumnInfo
        {
            get { return m_ColumnInfo; }
            set
            {
                m_ColumnInfo = value ?? "";
                int at = m_ColumnInfo.IndexOf("Columns:", StringComparison.Ordinal);
                string[] head = (at < 0 ? m_ColumnInfo : m_ColumnInfo.Substring(0, at)).Split(',');
                int n, width = 85, fixedCols = 0;
                if (!int.TryParse(head[0], out n)) return;
                if (head.Length > 1) int.TryParse(head[1], out fixedCols);
                if (head.Length > 5) int.TryParse(head[5], out width);
                SetColumnCount(n);
                Cols.Fixed = fixedCols;
                foreach (Column c in Cols.Items) c.Width = width;
                if (at < 0) return;
                foreach (string entry in m_ColumnInfo.Substring(at + 8).Split('\t'))
                {
                    Match m = Regex.Match(entry, @"^(\d+)\{(.*)\}$");
                    int idx;
                    if (!m.Success || !int.TryParse(m.Groups[1].Value, out idx) || idx >= n) continue;
                    Column c = Cols[idx];
                    foreach (Match kv in Regex.Matches(m.Groups[2].Value, "(\\w+):(\"[^\"]*\"|[^;]*);"))
                    {
                        string key = kv.Groups[1].Value, val = kv.Groups[2].Value.Trim('"');
                        if (key == "Width") c.Width = int.Parse(val, CultureInfo.InvariantCulture);
                        else if (key == "AllowEditing") c.AllowEditing = !string.Equals(val, "False", StringComparison.OrdinalIgnoreCase);
                        else if (key == "Style") ApplyStyle(c, val);
                    }
                }
                ApplyExtendLastCol();
            }
        }

        private static void ApplyStyle(Column c, string style)
        {
            foreach (Match kv in Regex.Matches(style, @"(\w+):([^;]*);"))
            {
                string key = kv.Groups[1].Value, val = kv.Groups[2].Value;
                if (key == "DataType") c.DataType = Type.GetType(val, false);
                else if (key == "TextAlign")
                {
                    // C1 names horizontal then vertical (LeftCenter); the DataGridView vertical then horizontal (MiddleLeft).
                    Match a = Regex.Match(val, "^(Left|Center|Right|General)(Top|Center|Bottom)$");
                    if (!a.Success) continue;
                    string h = a.Groups[1].Value == "General" ? "Left" : a.Groups[1].Value;
                    string v = a.Groups[2].Value == "Center" ? "Middle" : a.Groups[2].Value;
                    c.View.DefaultCellStyle.Alignment = (DataGridViewContentAlignment)Enum.Parse(typeof(DataGridViewContentAlignment), v + (h == "Center" ? "Center" : h));
                }
            }
        }

        private void ApplyExtendLastCol()
        {
            for (int i = 0; i < Cols.Count; i++)
                Cols[i].View.AutoSizeMode = ExtendLastCol && i == Cols.Count - 1 ? DataGridViewAutoSizeColumnMode.Fill : DataGridViewAutoSizeColumnMode.None;
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            ApplyExtendLastCol();
            base.OnLayout(e);
        }

        internal void SetColumnCount(int n)
        {
            while (Cols.Items.Count < n)
            {
                var col = new DataGridViewTextBoxColumn { SortMode = DataGridViewColumnSortMode.NotSortable, HeaderText = "" };
                View.Columns.Add(col);
                Cols.Items.Add(new Column(col));
            }
            while (Cols.Items.Count > n)
            {
                View.Columns.RemoveAt(n);
                Cols.Items.RemoveAt(n);
            }
        }

        internal void SetRowCount(int n)
        {
            if (View.ColumnCount == 0) SetColumnCount(1);
            FinishEditing();
            View.RowCount = Math.Max(0, n);
            ApplyRowHeight();
            // The cursor starts on the first cell below and right of the fixed ones and stays within the rows.
            if (m_Row < 0 && n > 0) { m_Row = Rows.Fixed; m_Col = Math.Min(Cols.Fixed, Cols.Count - 1); }
            if (m_Row >= Rows.Count) m_Row = n > 0 ? Rows.Count - 1 : -1;
        }

        /// <summary>Rows.DefaultSize, but high enough for the font (Mono's grid leaves out text that does not fit).</summary>
        internal void ApplyRowHeight()
        {
            int h = Math.Max(Rows.DefaultSize, View.Font.Height + 8);
            View.RowTemplate.Height = h;
            foreach (DataGridViewRow r in View.Rows) r.Height = h;
        }

        /// <summary>Moves the cursor to the cell; raises AfterRowColChange when it moved.</summary>
        public void Select(int row, int col)
        {
            if (row != m_EditRow || col != m_EditCol) FinishEditing();
            bool moved = row != m_Row || col != m_Col;
            m_Row = row; m_Col = col;
            m_Selecting = true;
            try
            {
                if (row >= Rows.Fixed && row < Rows.Count && col >= 0 && col < Cols.Count) View.CurrentCell = View.Rows[row - Rows.Fixed].Cells[col];
            }
            catch (InvalidOperationException) { }
            finally { m_Selecting = false; }
            if (moved) AfterRowColChange?.Invoke(this, new RangeEventArgs());
        }

        private void CursorMoved()
        {
            DataGridViewCell c = View.CurrentCell;
            if (c == null) return;
            int row = c.RowIndex + Rows.Fixed, col = c.ColumnIndex;
            if (row == m_Row && col == m_Col) return;
            FinishEditing();
            m_Row = row; m_Col = col;
            AfterRowColChange?.Invoke(this, new RangeEventArgs());
        }

        private bool CanEdit(int row, int col)
        {
            return row >= Rows.Fixed && row < Rows.Count && col >= Cols.Fixed && col < Cols.Count && Cols[col].AllowEditing;
        }

        /// <summary>Opens the editor on the cell, with the cell's text (or the given text, e.g. the first key typed).</summary>
        public bool StartEditing(int row, int col, string text = null)
        {
            if (!CanEdit(row, col)) return false;
            FinishEditing();
            if (row != m_Row || col != m_Col) Select(row, col);
            if (m_Editor == null)
            {
                m_Editor = new TextBox { BorderStyle = BorderStyle.None, Visible = false };
                m_Editor.KeyDown += Editor_KeyDown;
                m_Editor.LostFocus += (s, e) => FinishEditing();
                View.Controls.Add(m_Editor);
            }
            m_EditRow = row; m_EditCol = col;
            Rectangle r = View.GetCellDisplayRectangle(col, row - Rows.Fixed, false);
            m_Editor.Font = View.Font;
            m_Editor.Bounds = new Rectangle(r.X + 1, r.Y + Math.Max(0, (r.Height - m_Editor.PreferredHeight) / 2), r.Width - 2, r.Height - 2);
            m_Editor.Text = text ?? Convert.ToString(this[row, col], CultureInfo.CurrentCulture);
            m_Editing = true;
            m_Editor.Visible = true;
            m_Editor.Focus();
            if (text == null) m_Editor.SelectAll(); else m_Editor.SelectionStart = m_Editor.Text.Length;
            return true;
        }

        /// <summary>Ends the edit in progress: raises ValidateEdit; unless cancelled, stores Editor.Text converted to the
        /// column's DataType (empty text: Nothing; text that does not convert leaves the cell as it was) and raises AfterEdit.
        /// Returns False when the edit stays open (cancelled by ValidateEdit).</summary>
        public bool FinishEditing(bool cancel = false)
        {
            if (!m_Editing || m_Finishing) return true;
            m_Finishing = true;
            try
            {
                if (!cancel)
                {
                    var e = new ValidateEditEventArgs(m_EditRow, m_EditCol);
                    ValidateEdit?.Invoke(this, e);
                    if (e.Cancel) { m_Editor.Focus(); return false; }
                }
                m_Editing = false;
                string text = m_Editor.Text;
                m_Editor.Visible = false;
                View.Focus();
                if (cancel) return true;
                object value = text.Trim().Length == 0 ? null : (object)text;
                Type t = Cols[m_EditCol].DataType;
                if (value != null && t != null && t != typeof(string))
                {
                    try { value = Convert.ChangeType(text, t, CultureInfo.CurrentCulture); }
                    catch (Exception) { return true; }
                }
                this[m_EditRow, m_EditCol] = value;
                AfterEdit?.Invoke(this, new RowColEventArgs(m_EditRow, m_EditCol));
                return true;
            }
            finally { m_Finishing = false; }
        }

        /// <summary>Up and Down end the edit and move the cursor (Enter and Escape: see GridView).</summary>
        private void Editor_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Up && e.KeyCode != Keys.Down) return;
            int row = m_EditRow + (e.KeyCode == Keys.Down ? 1 : -1);
            if (FinishEditing() && row >= Rows.Fixed && row < Rows.Count) Select(row, m_EditCol);
            e.Handled = e.SuppressKeyPress = true;
        }

        /// <summary>The DataGridView that shows the cells. Enter or F2 opens the editor; while editing, Enter ends the
        /// edit and Escape drops it (the editor's dialog keys come here).</summary>
        internal sealed class GridView : DataGridView
        {
            private readonly C1FlexGrid m_Grid;
            internal GridView(C1FlexGrid grid) { m_Grid = grid; }
            protected override bool ProcessDialogKey(Keys keyData)
            {
                if (m_Grid.m_Editing && (keyData == Keys.Enter || keyData == Keys.Escape))
                {
                    m_Grid.FinishEditing(keyData == Keys.Escape);
                    return true;
                }
                if (!m_Grid.m_Editing && (keyData == Keys.Enter || keyData == Keys.F2) && m_Grid.StartEditing(m_Grid.Row, m_Grid.Col)) return true;
                return base.ProcessDialogKey(keyData);
            }
            /// <summary>Moves the cursor to the clicked cell before MouseDown is raised, as the grid does (a screen's
            /// MouseDown handler checks the cursor); Mono's DataGridView raises MouseDown first.</summary>
            protected override void OnMouseDown(MouseEventArgs e)
            {
                HitTestInfo hit = HitTest(e.X, e.Y);
                if (hit.Type == DataGridViewHitTestType.Cell) m_Grid.Select(hit.RowIndex + m_Grid.Rows.Fixed, hit.ColumnIndex);
                base.OnMouseDown(e);
            }
            protected override bool ProcessDataGridViewKey(KeyEventArgs e)
            {
                if (!m_Grid.m_Editing && (e.KeyData == Keys.Enter || e.KeyData == Keys.F2) && m_Grid.StartEditing(m_Grid.Row, m_Grid.Col)) return true;
                return base.ProcessDataGridViewKey(e);
            }
        }
    }
}
