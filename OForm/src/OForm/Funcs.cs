using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using ETL;
using FragsComps;

namespace OForm
{
    /// <summary>
    /// Builds the screens from their dictionaries and holds the handlers shared by their fields.
    /// Every control built here keeps its dictionary element, as a string, in its Tag.
    /// </summary>
    public static class Funcs
    {
        /// <summary>
        /// Builds a screen from its dictionary Global.PathXML + name + ".xml"; False when it cannot
        /// be read or a control cannot be built (the error is shown).
        /// Root: any element; its attributes set the form's properties (ClientSize="w, h"...) as a
        /// control's do; each child element with a "type" attribute is one control:
        /// "Name" (required) names it; "type" picks its class: textbox, label, checkbox, panel,
        /// checkedlistbox, listbox, treeview... (any System.Windows.Forms class, case ignored),
        /// fragbutton (Galdenix.Button), fraglabel (Galdenix.Label), fragcheck (Galdenix.Check),
        /// grid (MeGrid.Grid), chart (Charting.Chart). Attributes named like a public property set
        /// it (XEControlsProp): Text, Location="x, y", Size="w, h", Dock, BackColor="#RRGGBB",
        /// Font="Segoe UI, 9pt", Image="file" (Recursos), TextAlign, Visible, Enabled, TabIndex,
        /// MaxLength, OnClick (handler name), TipLabel... Lowercase attributes are data the code
        /// reads from the Tag (kbtype, nullvalue, insert, relation, notify, format...).
        /// Child elements with "type" are child controls (containers nest this way); a "Box"
        /// child sets the properties of the inner BoxLabel; other children (Get, Browse, Menu...)
        /// stay in the Tag. "v"/"e" default to Visible/Enabled, for LoadMoment.
        /// A textbox gets TextEnter/TextLeave/TextValidating/TextValidated, the kbtype key filter,
        /// Enter = next field and Global.KeyBrowse = the form method named by Browse@onclick.
        /// </summary>
        public static bool XESeletor(Control.ControlCollection ctrls, string name)
        {
            // A name that is itself a dictionary (EditControl.ShowForm given a model's XML) is parsed.
            XElement root = name.StartsWith("<") ? XElement.Parse(name) : Controls.OpenXElement(name, Global.PathXML);
            if (root == null)
            {
                return false;
            }
            try
            {
                XEControlsProp(ctrls.Owner, root, false);
                XESetCtrls(ctrls, root.Elements().ToList());
                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Dicionário " + name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }

        /// <summary>
        /// Applies the elements to the same-named controls of ctrls, creating the missing ones; the
        /// format is the one of XESeletor.
        /// </summary>
        public static void XESetCtrls(Control.ControlCollection ctrls, List<XElement> childs)
        {
            foreach (XElement xe in childs.Where(x => x.Attribute("type") != null))
            {
                Control c = ctrls[xe.Attribute("Name").Value];
                if (c == null)
                {
                    c = (Control)Activator.CreateInstance(CtrlType(xe.Attribute("type").Value));
                    c.Name = xe.Attribute("Name").Value;
                    ctrls.Add(c);
                    if (c.GetType() == typeof(TextBox))
                    {
                        c.Enter += TextEnter;
                        c.Leave += TextLeave;
                        c.Validating += TextValidating;
                        c.Validated += TextValidated;
                        c.KeyDown += TextKeyDown;
                        if (xe.Attribute("kbtype") != null)
                        {
                            c.KeyPress += OGrid.Funcs.TextKeyPress;
                        }
                    }
                }
                XEControlsProp(c, xe, false);
                XElement box = xe.Element("Box");
                if (box != null && c.Controls["BoxLabel"] != null)
                {
                    XEControlsProp(c.Controls["BoxLabel"], box, false);
                    box.Remove();
                }
                XESetCtrls(c.Controls, xe.Elements().ToList());
                XElement tag = new XElement(xe);
                tag.Elements().Where(x => x.Attribute("type") != null).Remove();
                tag.SetAttributeValue("v", (string)tag.Attribute("v") ?? (string)tag.Attribute("Visible") ?? "true");
                tag.SetAttributeValue("e", (string)tag.Attribute("e") ?? (string)tag.Attribute("Enabled") ?? "true");
                if (c is TextBox)
                {
                    SetNumFormats(tag);
                }
                c.Tag = tag.ToString();
            }
        }

        static Type CtrlType(string type)
        {
            switch (type)
            {
                case "fragbutton": return typeof(Galdenix.Button);
                case "fraglabel": return typeof(Galdenix.Label);
                case "fragcheck": return typeof(Galdenix.Check);
                case "grid": return typeof(MeGrid.Grid);
                case "chart": return typeof(System.Windows.Forms.DataVisualization.Charting.Chart);
            }
            return typeof(Control).Assembly.GetType("System.Windows.Forms." + type, true, true);
        }

        /// <summary>
        /// Sets each public property of ctrl named by an attribute of xe (exact case) from the
        /// attribute text: colours as HTML (#RRGGBB or a name), images as a file in Recursos,
        /// anything else through its type converter ("10, 20", "Top", "16", "Segoe UI, 9pt").
        /// Other attributes are left alone. With skipErrors a value that does not convert is
        /// skipped; otherwise the error is thrown.
        /// </summary>
        public static void XEControlsProp(Control ctrl, XElement xe, bool skipErrors = true) => SetProps(ctrl, xe, skipErrors);

        internal static void SetProps(object ctrl, XElement xe, bool skipErrors = true)
        {
            foreach (XAttribute a in xe.Attributes())
            {
                PropertyInfo p = ctrl.GetType().GetProperties().FirstOrDefault(x => x.Name == a.Name.LocalName && x.CanWrite);
                try
                {
                    if (p == null)
                    {
                        continue;
                    }
                    Size sz = Size.Empty;
                    p.SetValue(ctrl, p.PropertyType == typeof(Color) ? ColorTranslator.FromHtml(a.Value)
                        : p.PropertyType == typeof(Image) ? LoadImage(a.Value, ref sz, "\\Recursos\\")
                        : p.PropertyType == typeof(object) || p.PropertyType == typeof(string) ? a.Value
                        : TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(a.Value));
                }
                catch (Exception) when (skipErrors)
                {
                }
            }
        }

        /// <summary>
        /// Calls the form's non-public method name (case ignored) with args. A Boolean method gives
        /// its result, any other gives true; an empty name gives true.
        /// </summary>
        static bool CallForm(Control c, string name, params object[] args)
        {
            if (string.IsNullOrEmpty(name))
            {
                return true;
            }
            Form f = c.FindForm();
            return !(f.GetType().InvokeMember(name, Global.BindInvoke, null, f, args) is false);
        }

        /// <summary>
        /// Focus arrives: the text is shown without its format characters, kept in the "tag"
        /// attribute as the value to compare with on leaving, and the form's "callenter" method
        /// runs.
        /// </summary>
        public static void TextEnter(object sender, EventArgs e)
        {
            Control tb = (Control)sender;
            tb.Text = KeyBoard.ClearValue(tb.Text, tb.Attribute("unformat"));
            // Mono enters the field again when its Validating refused the value: that value is not
            // the one kept, so the next leave looks it up again instead of passing it unchanged.
            if (tb.Text == "" || tb.Text != tb.Attribute("refused"))
            {
                tb.SetAttribute("tag", tb.Text);
            }
            (tb as TextBox)?.SelectAll();
            CallForm(tb, tb.Attribute("callenter"), tb);
        }

        /// <summary>
        /// The text is formatted (format/unformat/kbtype; a value that does not format is
        /// refused). An unchanged value passes. An emptied field clears its relation and runs
        /// "callleave". A new value is checked by its Get element (ReadTable) or else by the
        /// form's "callfunction" method; a False result keeps the focus here.
        /// </summary>
        public static void TextValidating(object sender, CancelEventArgs e)
        {
            Control tb = (Control)sender;
            XElement xe = XElement.Parse(tb.Tag.ToString());
            string uf = (string)xe.Attribute("unformat") ?? "";
            tb.Text = tb.Text.Trim(' ', '\'');
            if (tb.Text != "" && xe.Attribute("format") != null)
            {
                tb.Text = KeyBoard.FormataDados(tb.Text, xe.Attribute("format").Value, (string)xe.Attribute("kbtype") ?? "String", uf);
                e.Cancel = tb.Text == "";
            }
            if (e.Cancel || KeyBoard.ClearValue(tb.Text, uf) == KeyBoard.ClearValue((string)xe.Attribute("tag") ?? "", uf))
            {
                return;
            }
            if (tb.Text == "")
            {
                ClearRelation(tb);
                e.Cancel = !CallForm(tb, (string)xe.Attribute("callleave"), tb);
                return;
            }
            e.Cancel = xe.Element("Get") != null ? !ReadTable(tb) : !CallForm(tb, (string)xe.Attribute("callfunction"), tb);
            if (e.Cancel)
            {
                tb.SetAttribute("refused", KeyBoard.ClearValue(tb.Text, uf));
            }
        }

        /// <summary>
        /// The accepted value becomes the one kept in "tag", and the form's "calltrue" method (its
        /// True&lt;Field&gt; handler) runs with the field.
        /// </summary>
        public static void TextValidated(object sender, EventArgs e)
        {
            ((Control)sender).SetAttribute("tag", ((Control)sender).Text);
            CallForm((Control)sender, ((Control)sender).Attribute("calltrue"), sender);
            Global.KeyEnter = false;
        }

        public static void TextLeave(object sender, EventArgs e) => OGrid.Funcs.TextLeave(sender, e);

        static void TextKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = (TextBox)sender;
            XAttribute browse = XElement.Parse(tb.Tag.ToString()).Element("Browse")?.Attribute("onclick");
            if (e.KeyCode == Keys.Enter && !tb.Multiline)
            {
                Global.KeyEnter = true;
                e.SuppressKeyPress = TextTabEnter(tb);
            }
            else if (e.KeyData == Global.KeyBrowse && browse != null)
            {
                e.Handled = true;
                CallForm(tb, browse.Value, tb);
            }
        }

        /// <summary>
        /// Tab/Enter: focus goes to the handle in "tabfocus", else to the next tab stop. True:
        /// the key is handled.
        /// </summary>
        public static bool TextTabEnter(Control ctrl) => Jump(ctrl, ctrl.Attribute("tabfocus"), true);

        /// <summary>
        /// Shift+Tab: focus goes to the handle in "shiftfocus", else to the previous tab stop.
        /// </summary>
        public static bool TextShiftTab(Control ctrl) => Jump(ctrl, ctrl.Attribute("shiftfocus"), false);

        static bool Jump(Control c, string handle, bool forward)
        {
            if (handle != "")
            {
                Control.FromHandle(new IntPtr(Convert.ToInt64(handle))).Focus();
            }
            else
            {
                c.FindForm().SelectNextControl(c, forward, true, true, true);
            }
            return true;
        }

        /// <summary>
        /// Drops the stored queries the form cached in Global.dtquery (GetQuery).
        /// </summary>
        public static void DelFormquery(string form)
        {
            foreach (DataRow r in Global.dtquery.Rows.Cast<DataRow>().Where(r => r[0].ToString() == form).ToList())
            {
                Global.dtquery.Rows.Remove(r);
            }
        }

        /// <summary>
        /// After a screen closed: the pending error marks and keys are cleared, and the last open
        /// screen is activated, or the main window shows its logo (lbLogotipo) when none is left.
        /// </summary>
        public static void ExitForm()
        {
            Global.FError.Clear();
            Global.KeyEnter = false;
            Global.KeyShift = false;
            List<Form> open = Application.OpenForms.Cast<Form>().Where(f => !f.IsDisposed).ToList();
            if (open.Count > 1)
            {
                open.Last().Activate();
            }
            else if (open.Count == 1)
            {
                Control logo = open[0].Controls.Find("lbLogotipo", true).FirstOrDefault();
                if (logo != null)
                {
                    logo.Visible = true;
                }
            }
        }

        /// <summary>
        /// Shows the row in the given controls, each taking the column of its own name.
        /// </summary>
        public static void DROfControls(IEnumerable<Control> ctrls, DataRow row)
        {
            foreach (Control c in ctrls.Where(c => row.Table.Columns.Contains(c.Name)))
            {
                SetValue(c, row[c.Name]);
            }
        }

        /// <summary>
        /// Shows each column of the row in the control of the same name anywhere on the form.
        /// </summary>
        public static void DRControls(DataRow row, Control form)
        {
            DROfControls(row.Table.Columns.Cast<DataColumn>().Select(dc => form.Controls.Find(dc.ColumnName, true).FirstOrDefault()).Where(c => c != null).ToList(), row);
        }

        /// <summary>
        /// Writes the controls' values (XETag.DrValue; checks as Boolean) into the row's columns of
        /// the same names.
        /// </summary>
        public static void OfControlsDR(IEnumerable<Control> ctrls, DataRow row)
        {
            foreach (Control c in ctrls.Where(c => row.Table.Columns.Contains(c.Name)))
            {
                row[c.Name] = c is Galdenix.Check ck ? ck.Checked : c is CheckBox cb ? cb.Checked : c.DrValue();
            }
        }

        static void SetValue(Control c, object v)
        {
            if (c is Galdenix.Check ck)
            {
                ck.Checked = !(v is DBNull) && Convert.ToBoolean(v);
            }
            else if (c is CheckBox cb)
            {
                cb.Checked = !(v is DBNull) && Convert.ToBoolean(v);
            }
            else
            {
                c.Text = v.ToString();
                c.Text = c.Formated();
            }
        }

        /// <summary>
        /// The field under validation when the user saves without leaving it: a changed value is
        /// validated now. False when it is refused.
        /// </summary>
        public static bool VDActiveControl(Control ctrl)
        {
            if (ctrl == null || ctrl.GetType() != typeof(TextBox) || ctrl.Tag == null)
            {
                return true;
            }
            string uf = ctrl.Attribute("unformat");
            if (KeyBoard.ClearValue(ctrl.Text, uf) == KeyBoard.ClearValue(ctrl.Attribute("tag"), uf))
            {
                return true;
            }
            CancelEventArgs e = new CancelEventArgs();
            TextValidating(ctrl, e);
            if (!e.Cancel)
            {
                TextValidated(ctrl, EventArgs.Empty);
            }
            return !e.Cancel;
        }

        /// <summary>
        /// The control's number as an SQL literal in the database culture; empty gives "0".
        /// </summary>
        public static string DBNumber(Control ctrl)
        {
            string s = ctrl.UnFormated();
            return s == "" ? "0" : decimal.Parse(s).ToString(Global.culturebd);
        }

        /// <summary>
        /// Looks up the field's value with the FormQuery of its Get element (query, number; local
        /// turns :name: into @name), the parameters coming from the controls listed in the query's
        /// Componentes. Found: the Get's "callfound" method runs, taking (field, table), or taking
        /// (field) after the first row was shown in the same-named controls; without callfound the
        /// row is just shown. Not found: "callnfound" runs with (field, table), "true" accepts, and
        /// none refuses.
        /// </summary>
        public static bool ReadTable(Control ctrl)
        {
            XElement get = XElement.Parse(ctrl.Tag.ToString()).Element("Get");
            DataTable dt = ReadQuery(ctrl, get);
            if (dt == null)
            {
                return false;
            }
            Form fr = ctrl.FindForm();
            string call = (string)get.Attribute(dt.Rows.Count > 0 ? "callfound" : "callnfound") ?? "";
            if (call == "" || call == "true")
            {
                if (dt.Rows.Count > 0)
                {
                    DRControls(dt.Rows[0], fr);
                }
                return dt.Rows.Count > 0 || call == "true";
            }
            MethodInfo m = fr.GetType().GetMethod(call, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (m.GetParameters().Length > 1)
            {
                return !(m.Invoke(fr, new object[] { ctrl, dt }) is false);
            }
            if (dt.Rows.Count > 0)
            {
                DRControls(dt.Rows[0], fr);
            }
            return !(m.Invoke(fr, new object[] { ctrl }) is false);
        }

        /// <summary>
        /// Runs the FormQuery named by the query/number attributes of q for the form holding ctrl;
        /// null when there is no such query or it fails.
        /// </summary>
        internal static DataTable ReadQuery(Control ctrl, XElement q)
        {
            Form fr = ctrl.FindForm();
            string[] query = DBSQL.Funcs.GetQuery(fr.Name, (string)q.Attribute("query"), (string)q.Attribute("number"));
            if (query[0] == "")
            {
                return null;
            }
            if (q.Attribute("local") != null)
            {
                query[0] = DBSQL.Funcs.DoisPontosToParameters(query[0]);
            }
            List<SqlParameter> pars = new List<SqlParameter>();
            DBSQL.Funcs.CtrlsParameters(query[1].Split(',').Where(n => n != "").Select(n => fr.Controls.Find(n, true).FirstOrDefault()).Where(c => c != null).ToList(), pars);
            return DBSQL.Funcs.DTReturn(pars, query[0]);
        }

        /// <summary>
        /// The cell's number; empty gives 0.
        /// </summary>
        public static object CellValue(DataGridViewCell cell)
        {
            return cell.Value == null || cell.Value is DBNull || cell.Value.ToString() == "" ? 0m : Convert.ToDecimal(cell.Value);
        }

        /// <summary>
        /// The control's number without its format characters; empty gives 0.
        /// </summary>
        public static object CtrlValue(Control ctrl)
        {
            string s = ctrl.UnFormated();
            return s == "" ? 0m : decimal.Parse(s);
        }

        public static bool IsNumeric(object value) => Microsoft.VisualBasic.Information.IsNumeric(value);

        /// <summary>
        /// Clears the controls beside ctrl whose "relation" contains ctrl's relation.
        /// </summary>
        public static void ClearRelation(Control ctrl)
        {
            string rel = ctrl.Attribute("relation");
            if (rel != "" && ctrl.Parent != null)
            {
                Controls.ClearControls(ctrl.Parent.Controls.OfType<Control>().Where(c => c != ctrl && c.Tag != null && c.Attribute("relation").Contains(rel)).ToList());
            }
        }

        /// <summary>
        /// Handle of the control of that name at any depth, or zero.
        /// </summary>
        public static IntPtr FindControlByName(Control parent, string name)
        {
            return parent.Controls.Find(name, true).FirstOrDefault()?.Handle ?? IntPtr.Zero;
        }

        /// <summary>
        /// Image of file name in the folder under the program's folder (e.g. "\Recursos\"), with its
        /// size; null when the file is missing.
        /// </summary>
        public static Image LoadImage(string name, ref Size size, string folder)
        {
            string file = Application.StartupPath + folder + name;
            if (name == "" || !File.Exists(file))
            {
                return null;
            }
            Image img = Image.FromFile(file);
            size = img.Size;
            return img;
        }

        /// <summary>
        /// The type the value reads as: Boolean, Int32, Decimal, DateTime or String.
        /// </summary>
        public static Type StringType(object value)
        {
            string s = Convert.ToString(value);
            return value is bool ? typeof(bool)
                : int.TryParse(s, NumberStyles.Integer | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out _) ? typeof(int)
                : decimal.TryParse(s, NumberStyles.Number, CultureInfo.CurrentCulture, out _) ? typeof(decimal)
                : DateTime.TryParse(s, out _) ? typeof(DateTime) : typeof(string);
        }

        /// <summary>
        /// True when a file can be written in the folder, made here when missing (the boletos'
        /// CNABREM is made by Bancos.InitPastaBoleto only after this test); otherwise the user is
        /// told. The folder is taken by its full path: Mono's Directory.CreateDirectory and
        /// File.Delete keep a relative path's backslashes (the seeded Boletos\) in one name.
        /// </summary>
        public static bool HasWritePermission(string path)
        {
            try
            {
                string dir = Path.GetFullPath(path);
                Directory.CreateDirectory(dir);
                string f = Path.Combine(dir, Guid.NewGuid().ToString("N") + ".tmp");
                File.WriteAllText(f, "");
                File.Delete(f);
                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show(path + Environment.NewLine + ex.Message, "Sem permissão de gravação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
        }

        /// <summary>
        /// Hands the text back as it is: no decoding is done here.
        /// </summary>
        public static string DecriptoMessage(string text) => text;

        /// <summary>
        /// Numeric fields without a format get one: "N" + their decimals (a number or a key of
        /// Global.drDecimal; integers N0), and the group separator of the culture as unformat.
        /// </summary>
        public static void SetNumFormats(XElement col)
        {
            string k = (string)col.Attribute("kbtype") ?? "";
            string d = (string)col.Attribute("decimal") ?? "";
            if (!"Decimal,Double,Single,Number,Int16,Int32,Int64".Split(',').Contains(k))
            {
                return;
            }
            if (col.Attribute("format") == null)
            {
                col.SetAttributeValue("format", "N" + (k.StartsWith("Int") || d == "" ? "0" : IsNumeric(d) ? d : Global.drDecimal[d].ToString()));
            }
            if (col.Attribute("unformat") == null)
            {
                col.SetAttributeValue("unformat", CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator);
            }
        }
    }
}
