using ETL;
using Galdenix;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;

namespace MeGrid
{
    /// <summary>
    /// DataGridView whose columns read their behaviour from XML held in HeaderCell.Tag. The hosting
    /// form supplies the named handlers, which are found by reflection as non-public instance
    /// methods, ignoring case.
    /// </summary>
    public class Grid : DataGridView
    {
        private bool cellleave;
        private bool showbrowse = false;
        private nint hwnbrowse = IntPtr.Zero;
        private bool colspan;
        private bool modify;
        private bool enterleave = true;
        bool editoff = true;
        /// <summary>
        /// Window handles of paired grids, the one below and the one above. Zero means no pairing
        /// in that direction.
        /// </summary>
        private nint ipsyncdown = IntPtr.Zero;
        private nint ipsyncup = IntPtr.Zero;
        private bool cellValueChanged;

      

        public Grid()
        {
            OGrid.Funcs.DGInit(this);
            KeepSelectionOf(this);
            KeepFocusOf(this);
        }
        /// <summary>
        /// Mono's grid, bound to a list, answers its own move of the current row (a click, an arrow
        /// key) by selecting that row alone before the click or key applies Ctrl or Shift, so
        /// Ctrl+click and Shift+Down left one row or none: the selection the click or key found is
        /// put back first. Every Grid does it; a plain DataGridView is given it by this.
        /// </summary>
        public static void KeepSelectionOf(DataGridView grid)
        {
            if (Type.GetType("Mono.Runtime") == null) return;
            DataGridViewRow[] before = null;
            grid.MouseDown += (s, e) => before = grid.SelectedRows.Cast<DataGridViewRow>().ToArray();
            grid.KeyDown += (s, e) => before = grid.SelectedRows.Cast<DataGridViewRow>().ToArray();
            grid.CurrentCellChanged += (s, e) =>
            {
                if (before != null)
                {
                    grid.ClearSelection();
                    foreach (DataGridViewRow r in before.Where(x => x.DataGridView == grid)) r.Selected = true;
                }
                before = null;
            };
        }
        /// <summary>
        /// The focus stays on the grid when the cell's editor that had it goes, as .NET keeps it: Mono's
        /// CancelEdit (Esc in a cell, a scroll, a refused value) disposes the focused editor and leaves
        /// the focus on no control, so keys (F5, F3) reached nothing. Every Grid does it; a plain
        /// DataGridView is given it by this.
        /// </summary>
        public static void KeepFocusOf(DataGridView grid)
        {
            grid.ControlRemoved += (s, e) =>
            {
                if (e.Control == grid.EditingControl && e.Control.ContainsFocus) grid.Focus();
            };
        }
        protected override bool ShowFocusCues => false;
        /// <summary>
        /// The visible columns in display order (Columns.GetFirstColumn/GetLastColumn give null
        /// under Mono).
        /// </summary>
        public IEnumerable<DataGridViewColumn> VisibleColumns => VisibleColumnsOf(this);
        /// <summary>The same for any grid, plain DataGridViews included.</summary>
        public static IEnumerable<DataGridViewColumn> VisibleColumnsOf(DataGridView grid) => grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex);
        /// <summary>
        /// Puts cell in place of the row's cell of that column, as row.Cells[column] = cell does in
        /// .NET; Mono's setter inserts it, moving the row's later cells one column on.
        /// </summary>
        public static void SetCell(DataGridViewRow row, string column, DataGridViewCell cell)
        {
            int i = row.DataGridView.Columns[column].Index;
            row.Cells[i] = cell;
            if (row.Cells.Count > row.DataGridView.Columns.Count)
            {
                row.Cells.RemoveAt(i + 1);
            }
        }
        /// <summary>
        /// The top-left displayed cell: first frozen (else first scrolled-in) visible column, first
        /// displayed row (Mono's DataGridView only returns what was set into it).
        /// </summary>
        public new DataGridViewCell FirstDisplayedCell
        {
            get { return FirstDisplayedCellOf(this); }
            set { base.FirstDisplayedCell = value; }
        }
        /// <summary>
        /// The last row shown, wholly or in part (below 0 when none is), counted from the first one;
        /// Mono's Rows.GetLastRow(Displayed) gives the last row, displayed or not (or one past it).
        /// </summary>
        public static int LastDisplayedRowOf(DataGridView grid) => grid.FirstDisplayedScrollingRowIndex + grid.DisplayedRowCount(true) - 1;
        /// <summary>The same for any grid, plain DataGridViews included.</summary>
        public static DataGridViewCell FirstDisplayedCellOf(DataGridView grid)
        {
            DataGridViewColumn col = VisibleColumnsOf(grid).FirstOrDefault(c => c.Frozen) ?? (grid.FirstDisplayedScrollingColumnIndex >= 0 ? grid.Columns[grid.FirstDisplayedScrollingColumnIndex] : VisibleColumnsOf(grid).FirstOrDefault());
            int row = grid.FirstDisplayedScrollingRowIndex >= 0 && grid.FirstDisplayedScrollingRowIndex < grid.Rows.Count ? grid.FirstDisplayedScrollingRowIndex : grid.Rows.Count > 0 ? 0 : -1;
            return col == null || row < 0 ? null : grid[col.Index, row];
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
          
            // Return and Tab behave the same way. While editing they run the shared validation and
            // consume the key. Otherwise they jump to the next row only when its first visible
            // cell is blank (Mono leaves no current row after a Tab past the row's last cell).
            if (keyData == Keys.Return)
            {
                if (EditingControl != null && EditingControl.ContainsFocus)
                {
                    OGrid.Funcs.ExecValidating((DataGridViewTextBoxEditingControl)EditingControl, keyData);
                   
                    return true;
                }
                else if (CurrentRow != null && RowCount - 1 > CurrentRow.Index && Rows[CurrentRow.Index + 1].Cells[VisibleColumns.FirstOrDefault().Name].FormattedValue.ToString() == "")
                {
                    CurrentCell = this[VisibleColumns.FirstOrDefault().Name, CurrentRow.Index + 1];
                    return true;
                }
            }
            else if (keyData == Keys.Tab)
            {
                
                if (EditingControl != null && EditingControl.ContainsFocus)
                {
                    OGrid.Funcs.ExecValidating((DataGridViewTextBoxEditingControl)EditingControl, keyData);
                    return true;
                }
                else if (CurrentRow != null && RowCount - 1 > CurrentRow.Index && Rows[CurrentRow.Index + 1].Cells[VisibleColumns.FirstOrDefault().Name].FormattedValue.ToString() == "")
                {
                    CurrentCell = this[VisibleColumns.FirstOrDefault().Name, CurrentRow.Index + 1];
                    return true;
                }
            }
            else if (keyData == Global.KeyBrowse && EditingControl != null && EditingControl.ContainsFocus && showbrowse && CellBrowse())
            {
                return true;
            }

            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Runs the form's ShowCellBrowse with the cell's editor, for the browse key and the look-up
        /// icon's click alike; false when it could not be run (the error is shown).
        /// </summary>
        bool CellBrowse()
        {
            try
            {
                var methodCallBrowse = FindForm().GetType().GetMethod("ShowCellBrowse", BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                var x = (Func<DataGridViewTextBoxEditingControl, Boolean>)Delegate.CreateDelegate(typeof(Func<DataGridViewTextBoxEditingControl, Boolean>), FindForm(), methodCallBrowse);

                x((DataGridViewTextBoxEditingControl)EditingControl);
                return true;
            }
            catch (Exception E)
            {
                MessageBox.Show(E.Message);
                return false;
            }
        }

        /// <summary>
        /// Setting this property replays leave and then enter on the current cell, refreshing its
        /// selection colours and scroll offset. CurrentCell must not be null at that point.
        /// </summary>
        public bool LeaveCell
        {
            get
            { return cellleave; }
            set
            {
                cellleave = value;
                enterleave = true;
                OnCellLeave(new DataGridViewCellEventArgs(this.CurrentCell.ColumnIndex, this.CurrentCell.RowIndex));
                OnCellEnter(new DataGridViewCellEventArgs(this.CurrentCell.ColumnIndex, this.CurrentCell.RowIndex));

            }
        }

        public bool ShowBrowse
        { get => showbrowse; set => showbrowse = value; }
        public bool Modify { get => modify; set => modify = value; }
        public bool EnterLeave { get => enterleave; set => enterleave = value; }
        public bool EditOff { get => editoff; set => editoff = value; }
        public bool ColSpan { get => colspan; set => colspan = value; }
        public IntPtr IpSyncDown { get => ipsyncdown; set => ipsyncdown = value; }
        public IntPtr IpSyncUp { get => ipsyncup; set => ipsyncup = value; }
        /// <summary>
        /// Takes a control name and resolves it anywhere on the form. An empty name, or one that
        /// matches no control, clears the upward pairing. The target must be a Grid, or the cast
        /// throws.
        /// </summary>
        public string GridSyncUp
        {
            set
            {
                if (value != null && value != "")
                {
                    Grid DGFind = (Grid)FindForm().Controls.Find(value, true).FirstOrDefault();
                    if (DGFind != null) ipsyncup = DGFind.Handle;
                    else ipsyncup = IntPtr.Zero;
                }
                else ipsyncup = IntPtr.Zero;
            }
        }

        protected override void OnLostFocus(EventArgs e)
        {
            if (ipsyncdown != IntPtr.Zero)
            {
                ClearSelection();
            }
            base.OnLostFocus(e);
        }
        /// <summary>
        /// Re-raises cell enter after focus returns, but only if enter/leave handling had been
        /// switched off.
        /// </summary>
        protected override void OnEnter(EventArgs e)
        {
            if (CurrentCell != null & (!enterleave))
            {
                enterleave = true;
                this.OnCellEnter(new DataGridViewCellEventArgs(CurrentCell.ColumnIndex, CurrentCell.RowIndex));

            }
            base.OnEnter(e);
        }
        /// <summary>
        /// Snaps the horizontal scroll to the far left or right when the current cell is in the
        /// first displayed column or the last visible one. Any failure falls back to offset 0.
        /// </summary>
        void PosHorizontalScrollingOffset()
        {

            if (CurrentCell != null & enterleave)
            {
                try
                {
                    if (CurrentCell.ColumnIndex == this.FirstDisplayedCell.ColumnIndex)
                    {
                        HorizontalScrollingOffset = 0;
                    }
                    else if (CurrentCell.ColumnIndex == VisibleColumns.Last().Index)
                    {
                        // The offset is estimated as display index times this column's width,
                        // which assumes columns of equal width.
                        HorizontalScrollingOffset = CurrentCell.OwningColumn.DisplayIndex * CurrentCell.OwningColumn.Width;
                    }
                }
                catch (Exception)
                {
                    HorizontalScrollingOffset = 0;
                }
            }
        }


        protected override void OnCellContentClick(DataGridViewCellEventArgs e)
        {
            base.OnCellContentClick(e);
            // Only checkbox columns whose header XML has a callout attribute reach the form. The
            // pending edit is ended first, so the handler sees the new checked state and a value
            // it sets is shown (Mono's check box cell toggles in edit mode without marking the
            // cell dirty, and its RefreshEdit throws while the cell is in edit mode).
            if (e.ColumnIndex >= 0 && e.RowIndex >= 0 && this.Columns[e.ColumnIndex] is DataGridViewCheckBoxColumn)
            {
                var txmlCalback = XElement.Parse(Columns[e.ColumnIndex].HeaderCell.Tag.ToString());
                if (txmlCalback.Attribute("callout") == null) return;
                EndEdit();
                DataGridViewCheckBoxCell chk = (DataGridViewCheckBoxCell)this[e.ColumnIndex, e.RowIndex];
                FindForm().GetType().InvokeMember(txmlCalback.Attribute("callout").Value, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod, null, FindForm(), new object[] { chk, CurrentRow });
            }
        }
        /// <summary>
        /// A grid given columns again from none starts at its left edge, as in .NET: Mono keeps the
        /// first column it had scrolled to (first_col_index) when the columns are cleared, and its
        /// OnPaint then reads past the fewer columns that follow.
        /// </summary>
        protected override void OnColumnAdded(DataGridViewColumnEventArgs e)
        {
            if (Columns.Count == 1)
            {
                typeof(DataGridView).GetField("first_col_index", BindingFlags.NonPublic | BindingFlags.Instance)?.SetValue(this, 0);
                HorizontalScrollBar.Value = HorizontalScrollingOffset = 0;
            }
            base.OnColumnAdded(e);
        }
        protected override void OnCellClick(DataGridViewCellEventArgs e)
        {
            
            if (RowCount > 0)
            {
                enterleave = true;
                try
                {
                    // A click in one grid moves its pair to the same column name. The grid below
                    // keeps its current row, while the grid above goes to its last row.
                    if (ipsyncdown != IntPtr.Zero)
                    {
                        Grid DGSyncDown = (Grid)FromHandle(ipsyncdown);
                        if (DGSyncDown.CurrentRow != null)
                        {
                            DGSyncDown.CurrentCell = DGSyncDown.Rows[DGSyncDown.CurrentRow.Index].Cells[this.CurrentCell.OwningColumn.Name];
                            DGSyncDown.OnCellLeave(new DataGridViewCellEventArgs(CurrentCell.ColumnIndex, CurrentCell.RowIndex));
                        }

                    }
                    else if (ipsyncup != IntPtr.Zero)
                    {
                        Grid DGSyncUp = (Grid)FromHandle(ipsyncup);
                        int ILast = DGSyncUp.RowCount - 1;
                        DGSyncUp.CurrentCell = DGSyncUp.Rows[ILast].Cells[this.CurrentCell.OwningColumn.Name];
                        DGSyncUp.CurrentCell.Selected = false;
                    }
                }
                catch (Exception E)
                {
                    MessageBox.Show(E.Message);
                }
            }

            base.OnCellClick(e);
        }
        /// <summary>
        /// Selection colours are set per cell. Entering a cell uses the grid's default style, and
        /// leaving it reverts to the rows' style.
        /// </summary>
        protected override void OnCellEnter(DataGridViewCellEventArgs e)
        {
            if (!enterleave) return;
            CurrentCell.Style.SelectionBackColor = this.DefaultCellStyle.SelectionBackColor;
            CurrentCell.Style.SelectionForeColor = this.DefaultCellStyle.SelectionForeColor;
            PosHorizontalScrollingOffset();
            base.OnCellEnter(e);
        }
        protected override void OnCellLeave(DataGridViewCellEventArgs e)
        {
            CurrentCell.Style.SelectionBackColor = this.RowsDefaultCellStyle.SelectionBackColor;
            CurrentCell.Style.SelectionForeColor = this.RowsDefaultCellStyle.SelectionForeColor;

            
            base.OnCellLeave(e);
        }
        /// <summary>
        /// Runs the form method named by attribute key on the column's Binding element, passing
        /// CurrentRow. A missing element, a missing method or a wrong signature is silently
        /// ignored.
        /// </summary>
        void KeyBinding(string key)
        {
            try
            {
                var tag = new XElement(XElement.Parse(CurrentCell.OwningColumn.HeaderCell.Tag.ToString()));
                if (tag.Element("Binding") != null)
                {
                    XElement xeBinding = tag.Element("Binding");
                    if (xeBinding.Attribute(key) != null)
                    {
                        try
                        {
                            var methodCallBind = FindForm().GetType().GetMethod(xeBinding.Attribute(key).Value, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                            var x = (Action<DataGridViewRow>)Delegate.CreateDelegate(typeof(Action<DataGridViewRow>), FindForm(), methodCallBind);
                            x(CurrentRow);
                        }
                        catch
                        {
                            //nothing
                        }
                    }
                }
            }
            catch 
            {
                //nothing
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
          
            if (CurrentCell == null) return;
            if (e.KeyData == Keys.Delete)
            {
                // A grid-level callkeydel handler takes precedence over the column's keydel
                // binding.
                string callkeydel = OForm.XETag.Attribute(this, "callkeydel");
                if (callkeydel != "")
                {
                    try
                    {
                        var methodCallBind = FindForm().GetType().GetMethod(callkeydel, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                        var x = (Action<DataGridViewRow>)Delegate.CreateDelegate(typeof(Action<DataGridViewRow>), FindForm(), methodCallBind);
                        x(CurrentRow);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show(err.Message, FindForm().Text);
                    }
                    return;
                }
                KeyBinding("keydel");
            }
            else if (e.KeyData == Keys.Down)
            {
                // Pressing Down on the last row moves focus to the first row of the grid below, in
                // the same column name. Up on row 0 moves to the last row of the grid above. The
                // key is not passed on in either case.
                if (ipsyncdown != IntPtr.Zero && CurrentRow.Index == this.RowCount - 1)
                {
                    Grid DGSyncDown = (Grid)FromHandle(ipsyncdown);
                    if (DGSyncDown.RowCount > 0)
                    {
                        DGSyncDown.CurrentCell = DGSyncDown.Rows[0].Cells[this.CurrentCell.OwningColumn.Name];
                        DGSyncDown.CurrentCell.Selected = true;
                        DGSyncDown.Focus();
                    }
                    return;
                }
            }
            else if (e.KeyData == Keys.Up)
            {
                if (ipsyncup != IntPtr.Zero && CurrentRow.Index == 0)
                {
                    Grid DGSyncUp = (Grid)FromHandle(ipsyncup);
                    int ILast = DGSyncUp.RowCount - 1;
                    if (ILast >= 0)
                    {
                        DGSyncUp.CurrentCell = DGSyncUp.Rows[ILast].Cells[this.CurrentCell.OwningColumn.Name];
                        DGSyncUp.CurrentCell.Selected = true;
                        DGSyncUp.Focus();
                    }
                    return;
                }
            }
            else if (e.KeyData == Keys.Insert)
            {
                KeyBinding("keyins");
            }
            else if (e.Control && e.KeyCode == Keys.C)
            {
                // The clipboard is cleared even when the cell is empty, so an empty cell leaves it
                // empty.
                Clipboard.Clear();
                string copyText = this.CurrentCell.FormattedValue.ToString();
                if (copyText != "") Clipboard.SetText(copyText);
                return;
            }
            else if (e.KeyData == Keys.Space && CurrentCell is DataGridViewCheckBoxCell)
            {
                // A check box is ticked when Space is released, as in .NET (OnKeyUp): Mono ticks it
                // when Space is pressed, and the release then presses the default button of the
                // confirmation that its callout shows.
                return;
            }
            else if (this.EditingControl == null)
            {
                int ncol = this.CurrentCell.ColumnIndex;
                if (Columns[ncol].ValueType == typeof(string))
                {
                    // The key codes cover A–Z, the numpad digits and the top-row digits. A key
                    // press jumps to the next row whose text starts with the key's name, ignoring
                    // case, and wraps to the first match from the top when none follows.
                    if ((e.KeyData >= Keys.A && e.KeyData <= Keys.Z) || e.KeyData >= Keys.NumPad0 && e.KeyData <= Keys.NumPad9 || e.KeyData >= Keys.D0 && e.KeyData <= Keys.D9)
                    {
                        KeysConverter kc = new KeysConverter();
                        List<DataGridViewRow> rows = Rows.Cast<DataGridViewRow>().Where(r => r.Index > this.CurrentRow.Index & r.Cells[ncol].FormattedValue.ToString().StartsWith(kc.ConvertToString(e.KeyCode), true, CultureInfo.InvariantCulture)).ToList();
                        if (rows.Count > 0)
                        {
                            CurrentCell = rows.First().Cells[ncol];
                        }
                        else
                        {
                            rows = Rows.Cast<DataGridViewRow>().Where(r => r.Cells[ncol].FormattedValue.ToString().StartsWith(kc.ConvertToString(e.KeyCode), true, CultureInfo.InvariantCulture)).ToList();
                            if (rows.Count > 0)
                            {
                                CurrentCell = rows.First().Cells[ncol];
                            }
                        }
                        rows.Clear();
                        return;
                    }
                }
            }
            base.OnKeyDown(e);
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Space && CurrentCell is DataGridViewCheckBoxCell) ProcessSpaceKey(e.KeyData);
            base.OnKeyUp(e);
        }

        protected override void OnCellBeginEdit(DataGridViewCellCancelEventArgs e)
        {
            DataGridViewCell cell = this[e.ColumnIndex, e.RowIndex];
            DataGridViewRow row = Rows[e.RowIndex];
            DataGridViewColumn col = this.Columns[e.ColumnIndex];
            if (col.HeaderCell.Tag == null) return;
            // The value before editing is kept in cell.Tag, and OnCellEndEdit clears it again.
            cell.Tag = cell.Value;
            var cellxml = XElement.Parse(col.HeaderCell.Tag as string);
            if (cellxml != null)
            {

                // A depend column must be non-empty in the current row, or editing is cancelled.
                if (cellxml.Attribute("depend") != null)
                {
                    bool bVal = this.CurrentRow.Cells[cellxml.Attribute("depend").Value].FormattedValue.ToString() != "";
                    if (bVal == false)
                    {
                        e.Cancel = true;
                        return;
                    }
                }
                string fEnter = cellxml.Attribute("callenter")?.Value;
                if (!string.IsNullOrEmpty(fEnter))
                {
                    var form = FindForm();
                    if (form != null)
                    {
                        var methodInfo = form.GetType().GetMethod(fEnter, BindingFlags.NonPublic | BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.InvokeMethod);
                        if (methodInfo != null)
                        {
                            // A true result from callenter cancels the edit. In either case the
                            // base handler is skipped once the method exists.
                            bool lRet = (bool)methodInfo.Invoke(form, new object[] { CurrentRow });
                            if (lRet) e.Cancel = true;
                            return;
                        }
                    }
                }
                
            }
            base.OnCellBeginEdit(e);
        }
        protected override void OnEditingControlShowing(DataGridViewEditingControlShowingEventArgs e)
        {
            var ctl = e.Control;
            if (ctl is TextBox txt)
            {
                txt.CharacterCasing = CharacterCasing.Normal;
                DataGridViewCell Cell = this.CurrentCell;
                DataGridViewColumn Column = Cell.OwningColumn;
                txt.Name = Column.Name;
                XElement xeCol = XElement.Parse(Column.HeaderCell.Tag.ToString());
                // ucase holds a raw CharacterCasing number: 0 Normal, 1 Upper, 2 Lower.
                int x = xeCol.Attribute("ucase") == null ? 0 : Convert.ToInt32(xeCol.Attribute("ucase").Value);

                txt.CharacterCasing = (CharacterCasing)x;

                XAttribute attMaxLength = xeCol.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
                // Every text column needs a MaxLength attribute, matched ignoring case. A missing
                // one makes attMaxLength null and throws. A length of 0 makes the editor read-only.
                txt.MaxLength = Convert.ToInt32(attMaxLength.Value);
                // The controls are detached before attaching because the editing control is
                // reused, and attaching alone would stack handlers.
                txt.Leave -= TextBox_Leave;
                txt.Leave += TextBox_Leave;
                txt.KeyPress -= OGrid.Funcs.TextKeyPress;
                txt.KeyPress += OGrid.Funcs.TextKeyPress;
                if (xeCol.Attribute("unformat") != null) txt.Text = FragsComps.KeyBoard.ClearValue(txt.Text, xeCol.Attribute("unformat").Value);
                txt.ReadOnly = Cell.ReadOnly | txt.MaxLength == 0;
                txt.Tag = xeCol.ToString();
                showbrowse = false;
                if (xeCol.Element("Browse") != null)
                {
                    try
                    {
                        showbrowse = true;
                        ShowIconBrowse(Cell, e.CellStyle.BackColor);
                    }
                    catch
                    {
                        showbrowse = false;
                    }
                }
            }
        }
        private void TextBox_Leave(object sender, EventArgs e)
        {
            if (sender is TextBox txt)
            {
                txt.CharacterCasing = CharacterCasing.Normal;
            }
        }
        protected override void OnCellDoubleClick(DataGridViewCellEventArgs e)
        {
            if (this.CurrentCell.OwningColumn.HeaderCell.Tag == null) return;
            var calldblclick = OGrid.XECol.Attribute(this.CurrentCell.OwningColumn, "calldblclick");
            if (calldblclick != "")
            {
                try
                {
                    FindForm().GetType().InvokeMember(calldblclick, (BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod), null, FindForm(), new object[] { CurrentCell });
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Chamada de Funções", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            base.OnCellDoubleClick(e);
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            if (CurrentRow != null)
            {
                var calldblclick = OForm.XETag.Attribute(this, "calldblclick");
                if (calldblclick != "")
                {
                    try
                    {
                        FindForm().GetType().InvokeMember(calldblclick, (BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod), null, FindForm(), new object[] { CurrentRow });
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Chamada de Funções", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
            }

            base.OnDoubleClick(e);
        }
        /// <summary>
        /// Gives the current cell the colour, e.g. back to the rows' colour once its error is gone.
        /// </summary>
        public void ChangeForeColor(Color color)
        {
            if (CurrentCell != null) CurrentCell.Style.ForeColor = color;
        }
        public void ShowIconBrowse(DataGridViewCell C, Color back)
        {
            // Positions the form's single control named Browse at the right edge of cell C,
            // caching its handle. When the grid sits in a container other than the form, the
            // container's offset is added; only one level of nesting is accounted for.
            var xetag = new XElement(XElement.Parse(C.OwningColumn.HeaderCell.Tag.ToString()).Element("Browse"));
            xetag.SetAttributeValue("parent", this.Name.ToString());
            Galdenix.Button btn;
            if (hwnbrowse == IntPtr.Zero)
            {
                btn = (Galdenix.Button)FindForm().Controls["Browse"];
                hwnbrowse = btn.Handle;
                // A click on the icon (its box or its caption) runs the look-up of the grid it stands on
                // as the browse key does, with the cell's editor: the button's own OnClick would hand
                // the method the button, which no ShowCellBrowse takes.
                foreach (Control c in new Control[] { btn, btn.Controls["BoxLabel"] })
                {
                    c.Click += (s, e) => { if (showbrowse && EditingControl != null && OForm.XETag.Attribute(btn, "parent") == Name) CellBrowse(); };
                }
            }
            else
            {
                btn = (Galdenix.Button)FromHandle(hwnbrowse);
            }
            btn.TipLabel = xetag.Attribute("tiplabel").Value;
            btn.BoxColor = back;
            btn.BackColor = back;
            btn.BorderColor = back;
            var rect = C.DataGridView.GetCellDisplayRectangle(C.ColumnIndex, C.RowIndex, true);
            var pt = C.DataGridView.Location;

            if (this.Parent.Name != FindForm().Name)
            {
                var ptParent = this.Parent.Location;
                pt.X += ptParent.X;
                pt.Y += ptParent.Y;
            }
           

            btn.Location = new Point(rect.X + pt.X + rect.Width - btn.Width - 1, rect.Y + pt.Y);
            btn.BringToFront();
            xetag.SetAttributeValue("v", "false");
            xetag.SetAttributeValue("e", "true");
            xetag.SetAttributeValue("fix", "1");


            btn.Tag = xetag.ToString();
            btn.Visible = true;


        }

        protected override void OnScroll(ScrollEventArgs e)
        {
            // Scrolling abandons any edit in progress and hides the browse button. In EditOnEnter
            // mode it also moves to the next visible, non-read-only column.
            if (IsCurrentCellInEditMode)
            {
                CancelEdit();
                EndEdit();
                if (EditMode == DataGridViewEditMode.EditOnEnter & hwnbrowse != IntPtr.Zero)
                {
                    FromHandle(hwnbrowse).Visible = false;
                    var NextCol = Columns.GetNextColumn(CurrentCell.OwningColumn, DataGridViewElementStates.Visible, DataGridViewElementStates.ReadOnly);
                    if (NextCol != null) CurrentCell = this[NextCol.Index, CurrentRow.Index];
                }
            }

            if (e.ScrollOrientation == ScrollOrientation.HorizontalScroll)
            {
                try
                {
                    // A horizontal scroll is mirrored onto the paired grid, with the grid below
                    // taking precedence.
                    if (ipsyncdown != IntPtr.Zero)
                    {
                        Grid DGSyncDown = (Grid)FromHandle(ipsyncdown);
                        DGSyncDown.HorizontalScrollingOffset = e.NewValue;
                    }
                    else if (ipsyncup != IntPtr.Zero)
                    {
                        Grid DGSyncUp = (Grid)FromHandle(ipsyncup);
                        DGSyncUp.HorizontalScrollingOffset = e.NewValue;
                    }
                }
                catch (Exception E)
                {
                    MessageBox.Show(E.Message);
                }
            }


            base.OnScroll(e);
        }

        protected override void OnCellEndEdit(DataGridViewCellEventArgs e)
        {
            if (hwnbrowse != IntPtr.Zero) FromHandle(hwnbrowse).Visible = false;
            CurrentCell.Tag = null;
            // Mono commits the editor's text as the cell's value (and its cells report Object as
            // their ValueType); .NET parses it to the column's ValueType (a date column holds a
            // DateTime), as it is done here.
            Type vt = CurrentCell.OwningColumn.ValueType;
            if (CurrentCell.Value is string sv && sv != "" && vt != null && vt != typeof(string) && vt != typeof(object))
            {
                try { CurrentCell.Value = Convert.ChangeType(sv, Nullable.GetUnderlyingType(vt) ?? vt, CultureInfo.CurrentCulture); }
                catch (Exception) { }
            }
            // validated fires only if a value changed during this edit. The form method receives
            // this grid's handle and the event args.
            if (cellValueChanged)
            {
                if (CurrentCell.OwningColumn.HeaderCell.Tag != null)
                {
                    var tag = new XElement(XElement.Parse(CurrentCell.OwningColumn.HeaderCell.Tag.ToString()));
                    if (tag.Attribute("validated") != null)
                    {
                        var methodCallValidate = FindForm().GetType().GetMethod(tag.Attribute("validated").Value, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                        var x = (Action<nint, DataGridViewCellEventArgs>)Delegate.CreateDelegate(typeof(Action<nint, DataGridViewCellEventArgs>), FindForm(), methodCallValidate);
                        x(Handle, e);
                    }
                }

                cellValueChanged = false;
            }
            base.OnCellEndEdit(e);
        }

        bool inCellChange;
        protected override void OnCellValueChanged(DataGridViewCellEventArgs e)
        {
            // Changes made while enter/leave is off, such as bulk loads, neither mark the grid
            // modified nor call cellchange. The nomodify attribute keeps Modify false.
            if (enterleave & CurrentCell != null)
            {
                cellValueChanged = true;
                var tag = new XElement(XElement.Parse(CurrentCell.OwningColumn.HeaderCell.Tag.ToString()));
                Modify = tag.Attribute("nomodify") == null;
                // Mono raises CellValueChanged even when a cell is set to the value it holds (.NET
                // only on a change), so a cellchange handler that sets a cell is not re-entered.
                if (tag.Attribute("cellchange") != null && !inCellChange)
                {
                    try
                    {
                        inCellChange = true;
                        var methodCallCellChange = FindForm().GetType().GetMethod(tag.Attribute("cellchange").Value, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                        var x = (Action<DataGridViewCell>)Delegate.CreateDelegate(typeof(Action<DataGridViewCell>), FindForm(), methodCallCellChange);
                        x(CurrentCell);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show(err.Message);
                    }
                    finally
                    {
                        inCellChange = false;
                    }
                }
            }
            base.OnCellValueChanged(e);
        }
        /// <summary>
        /// Raises RowValidating for the row being left, as .NET does here (Mono's DataGridView
        /// never raises it); a cancel keeps the current cell. Mono's rebinding, as when the form
        /// leaves its owner on being disposed, clears the current cell with no row left by the user.
        /// A runtime that raises it itself for the same move is not heard a second time.
        /// </summary>
        protected override bool SetCurrentCellAddressCore(int columnIndex, int rowIndex, bool setAnchorCellAddress, bool validateCurrentCell, bool throughMouseClick)
        {
            // Mono moves the current cell of a bound grid while its list has already lost items its
            // rows still show (a row being removed, a filter), so the row entered reads another item
            // (or none). As .NET does, the current cell is left until the rows go, then set on the
            // row taking the removed one's place.
            if (rowIndex >= 0 && DataSource != null && BindingContext[DataSource, DataMember].Count < Rows.Count - (NewRowIndex >= 0 ? 1 : 0))
            {
                removedColumn = columnIndex;
                SetCurrentCellAddressCore(-1, -1, setAnchorCellAddress, validateCurrentCell, throughMouseClick);
                return false;
            }
            if (!rebinding && CurrentCell != null && rowIndex != CurrentCell.RowIndex)
            {
                var e = new DataGridViewCellCancelEventArgs(CurrentCell.ColumnIndex, CurrentCell.RowIndex);
                OnRowValidating(e);
                if (e.Cancel) return false;
                rowValidated = true;
            }
            try
            {
                return base.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick);
            }
            finally
            {
                rowValidated = false;
            }
        }
        private bool rebinding, rowValidated;
        private int removedColumn = -1;
        protected override void OnRowsRemoved(DataGridViewRowsRemovedEventArgs e)
        {
            base.OnRowsRemoved(e);
            int column = removedColumn;
            removedColumn = -1;
            if (column >= 0 && RowCount > 0) CurrentCell = Rows[Math.Min(e.RowIndex, RowCount - 1)].Cells[column];
        }
        protected override void OnBindingContextChanged(EventArgs e)
        {
            rebinding = true;
            base.OnBindingContextChanged(e);
            rebinding = false;
        }
        protected override void OnRowValidating(DataGridViewCellCancelEventArgs e)
        {
            if (rowValidated) return;
            // A row with an edit that cannot be committed cannot be left.
            if (this.IsCurrentCellInEditMode && !this.EndEdit())
            {
                e.Cancel = true;
                return;
            }
            base.OnRowValidating(e);


            if (e.RowIndex >= 0 && enterleave)
            {
                // The grid's own Tag must hold XML. A validating handler that does not cancel
                // resets Modify, and one that cancels puts focus back in the editor.
                var tag = new XElement(XElement.Parse(this.Tag.ToString()));
                if (tag.Attribute("validating") != null)
                {
                    var methodCallValidating = FindForm().GetType().GetMethod(tag.Attribute("validating").Value, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic);
                    var x = (Action<DataGridViewCellCancelEventArgs>)Delegate.CreateDelegate(typeof(Action<DataGridViewCellCancelEventArgs>), FindForm(), methodCallValidating);
                    x(e);
                    if (!e.Cancel)
                    {
                        Modify = false;
                    }
                    else
                    {
                        EditingControl?.Focus();
                    }
                }
            }
        }

    }
}
