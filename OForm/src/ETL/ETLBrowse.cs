using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;

namespace ETL
{
    /// <summary>
    /// Lookup list shown under the calling field. Enter or a double-click picks the current row,
    /// Esc closes without a choice.
    /// </summary>
    public class ETLBrowse : Form
    {
        private readonly BrowseGrid fgBrowse = new BrowseGrid { Name = "fgBrowse", Dock = DockStyle.Fill, ReadOnly = true, RowHeadersVisible = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect };
        private Control caller;
        private XElement xbrowse;

        public ETLBrowse()
        {
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Controls.Add(fgBrowse);
            fgBrowse.DoubleClick += (s, e) => Escolha();
        }

        /// <summary>
        /// Shows dt, or else the rows of the FormQuery named by the query/number attributes of the
        /// Browse element in the sender's Tag (a grid cell editor reads its row's cells too). The
        /// Browse attributes cols/width/align lay out the columns (OGrid.Funcs.XEColumns); the
        /// "Grid" child of xstyle styles the list: its attributes set grid properties and its
        /// children set the cell styles they are named after (DefaultCellStyle...). On a pick
        /// the Browse "callfound" method of the form runs with (sender, row), or with (sender)
        /// once the row was copied; without it the row is copied into the same-named controls
        /// (a cell editor: into its grid row). A cell editor takes the chosen value of its column
        /// before the callfound runs.
        /// The Browse element of the sender's Tag and the form's XML Tag get choice="true" or
        /// "false".
        /// </summary>
        public void ShowBrowse(Control sender, XElement xstyle, DataTable dt)
        {
            caller = sender;
            xbrowse = XElement.Parse(sender.Tag.ToString()).Element("Browse");
            SetChoice(false);
            if (dt == null && xbrowse != null)
            {
                bool like = sender is TextBox && OForm.XETag.Attribute(sender, "kbtype") == "String" && !sender.Text.Contains('%');
                sender.Text += like ? "%" : "";
                dt = sender is DataGridViewTextBoxEditingControl ed ? OGrid.Funcs.ReadTableBrowse(ed, ed.EditingControlDataGridView) : OForm.Funcs.ReadQuery(sender, xbrowse);
                sender.Text = like ? sender.Text.TrimEnd('%') : sender.Text;
            }
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }
            XElement grid = xstyle.Element("Grid") ?? new XElement("Grid");
            fgBrowse.Tag = grid.ToString();
            OForm.Funcs.SetProps(fgBrowse, grid);
            foreach (XElement style in grid.Elements())
            {
                OForm.Funcs.SetProps(typeof(DataGridView).GetProperty(style.Name.LocalName).GetValue(fgBrowse), style);
            }
            fgBrowse.DataSource = dt;
            ShowDialog(sender.FindForm());
        }

        protected override void OnLoad(EventArgs e)
        {
            if (xbrowse?.Attribute("cols") != null)
            {
                OGrid.Funcs.XEColumns(fgBrowse, xbrowse);
            }
            int w = fgBrowse.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).Sum(c => c.Width);
            ClientSize = new Size(w + SystemInformation.VerticalScrollBarWidth + 2, fgBrowse.ColumnHeadersHeight + Math.Min(fgBrowse.RowCount, 15) * fgBrowse.RowTemplate.Height + 2);
            Location = caller.PointToScreen(new Point(0, caller.Height));
            // A list wider than the room right of its caller moves left to stay on the screen.
            Rectangle area = Screen.FromControl(caller).WorkingArea;
            Location = new Point(Math.Max(area.Left, Math.Min(Location.X, area.Right - Width)), Location.Y);
            base.OnLoad(e);
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData == Keys.Enter)
            {
                Escolha();
            }
            else if (keyData == Keys.Escape)
            {
                Close();
            }
            else
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            return true;
        }

        private void Escolha()
        {
            DataGridViewRow row = fgBrowse.CurrentRow;
            if (row == null)
            {
                return;
            }
            Form fr = caller.FindForm();
            string callfound = (string)xbrowse?.Attribute("callfound") ?? "";
            MethodInfo m = callfound == "" ? null : fr.GetType().GetMethod(callfound, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase);
            bool two = m != null && m.GetParameters().Length > 1;
            if (caller is DataGridViewTextBoxEditingControl ed)
            {
                if (!two)
                {
                    OGrid.Funcs.DGRowDGRow(row, ed.EditingControlDataGridView.CurrentRow);
                }
                ed.Text = fgBrowse.Columns.Contains(ed.Name) ? row.Cells[ed.Name].FormattedValue.ToString() : ed.Text;
            }
            else if (!two)
            {
                OGrid.Funcs.DGRowControls(row, fr.Controls);
            }
            SetChoice(m == null || !(m.Invoke(fr, two ? new object[] { caller, row } : new object[] { caller }) is false));
            // A row was picked (Esc closes the list with Cancel).
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Enter and Esc reach the list before the grid's own row keys.
        /// </summary>
        private class BrowseGrid : MeGrid.Grid
        {
            protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
            {
                return keyData == Keys.Enter || keyData == Keys.Escape ? ((ETLBrowse)FindForm()).ProcessCmdKey(ref msg, keyData) : base.ProcessCmdKey(ref msg, keyData);
            }
        }

        private void SetChoice(bool choice)
        {
            XElement tag = XElement.Parse(caller.Tag.ToString());
            tag.Element("Browse")?.SetAttributeValue("choice", choice ? "true" : "false");
            caller.Tag = tag.ToString();
            Form fr = caller.FindForm();
            XElement ft = fr.Tag == null ? new XElement("row") : fr.Tag.ToString().StartsWith("<") ? XElement.Parse(fr.Tag.ToString()) : null;
            ft?.SetAttributeValue("choice", choice ? "true" : "false");
            fr.Tag = ft?.ToString() ?? fr.Tag;
        }
    }
}
