/*
 * Static helpers that tie DataGridView grids of the Grid type to XML column descriptions, to form
 * controls and to database lookups. XERowColumns or XEColumns shape the columns and store XML in
 * each HeaderCell.Tag. That XML, and the same format in an editing control's Tag, is the state
 * later read by keyboard handling, validation, lookups, totals and DataTable building.
 * ExecValidating runs CellValidating, which may call ReadTable, and on Tab or Enter it then moves
 * focus with SetGoFocus or SetNextColumn. Form callbacks named in the XML are found by reflection
 * on the owning form, and flags in ETL.Global are set and cleared along the way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Data;
using System.Xml.Linq;
using System.Data.SqlClient;
using System.Drawing;
using MeGrid;
using OForm;
using Galdenix;

namespace OGrid
{
	public class Funcs
	{


		/// <summary>
		/// Copies each source cell value into the destination cell with the same column name.
		/// Columns the destination grid lacks are skipped, and values are assigned as they are,
		/// with no type conversion.
		/// </summary>
		public static void DGRowDGRow(DataGridViewRow roworigem, DataGridViewRow rowdestino)
		{
			foreach (DataGridViewCell c in roworigem.Cells)
			{
				// The name comes from the source cell's own grid, so the two rows may belong to
				// different grids with different column orders.
				var colName = c.DataGridView.Columns[c.ColumnIndex].Name;
				if (rowdestino.DataGridView.Columns.Contains(colName))
				{
					rowdestino.Cells[colName].Value = c.Value;
				}
			}
		}

		/// <summary>
		/// Pushes one grid row into form controls matched by column name. Columns without a control
		/// are skipped, and a control of any type other than the five listed stays untouched. Check
		/// boxes take the raw cell value cast to bool, so those cells must hold a bool; other
		/// controls get the formatted text.
		/// </summary>
		public static void DGRowControls(DataGridViewRow dgrow, Control.ControlCollection Ctrls)
		{
			foreach (DataGridViewCell c in dgrow.Cells)
			{
				var colName = c.DataGridView.Columns[c.ColumnIndex].Name;
				// Find with true also searches nested containers; when names repeat, the first
				// match wins.
				var ctrl = Ctrls.Find(colName, true).FirstOrDefault();
				if (ctrl != null)
				{
					// Exact type comparison, so a class derived from TextBox or Label does not
					// match any branch.
					if (ctrl.GetType() == typeof(TextBox) || ctrl.GetType() == typeof(System.Windows.Forms.Label))
						ctrl.Text = c.FormattedValue.ToString();
					else if (ctrl.GetType() == typeof(Galdenix.Label))
						((Galdenix.Label)ctrl).Text = c.FormattedValue.ToString();
					else if (ctrl.GetType() == typeof(Galdenix.Check))
						((Galdenix.Check)ctrl).Checked = (bool)c.Value;
					else if (ctrl.GetType() == typeof(CheckBox))
						((CheckBox)ctrl).Checked = (bool)c.Value;
					else if (ctrl.GetType() == typeof(Galdenix.Digits))
						ctrl.Text = c.FormattedValue.ToString();
				}
			}
		}

		/// <summary>
		/// Reverse of DGRowControls, driven by the controls: every control passed in must have a
		/// same-named cell, or the cell indexer throws. Check boxes read the cell as bool, all
		/// others get the formatted text.
		/// </summary>
		public static void DGRowOfControls(DataGridViewRow dgrow, IEnumerable<Control> Ctrls)
		{
			foreach (var c in Ctrls)
			{
				if (c.GetType() == typeof(Galdenix.Check))
				{
					((Galdenix.Check)c).Checked = (bool)dgrow.Cells[c.Name].Value;
				}
				else if (c.GetType() == typeof(CheckBox))
				{
					((CheckBox)c).Checked = (bool)dgrow.Cells[c.Name].Value;
				}
				else
				{
					c.Text = dgrow.Cells[c.Name].FormattedValue.ToString();
				}
			}
		}

		/// <summary>
		/// Writes control values back into the row by control name. Check boxes store a bool, and
		/// every other control stores its Text as a string, so the cell receives text even for
		/// numeric columns.
		/// </summary>
		public static void OfControlsRow(IEnumerable<Control> Ctrls, DataGridViewRow dgrow)
		{
			foreach (var c in Ctrls)
			{
				if (c.GetType() == typeof(Galdenix.Check))
				{
					// Cast to the Galdenix.Check type so its Checked value is read, not its Text.
					dgrow.Cells[c.Name].Value = ((Galdenix.Check)c).Checked;
				}
				else if (c.GetType() == typeof(CheckBox))
				{
					dgrow.Cells[c.Name].Value = ((CheckBox)c).Checked;
				}
				else
				{
					dgrow.Cells[c.Name].Value = c.Text;
				}
			}
		}

		/// <summary>
		/// Lays out existing columns by position from the comma lists in the cols, width and align
		/// attributes of e, after turning the Grid's EnterLeave off so CellValidating ignores edits
		/// meanwhile. nSort is cast to DataGridViewColumnSortMode, so 0 is NotSortable, 1 Automatic
		/// and 2 Programmatic. Columns beyond the list stay hidden, and the list must not have more
		/// entries than the grid has columns.
		/// </summary>
		public static void XEColumns(DataGridView dg, XElement e, Int32 nSort = 1, Int32 setTag = 1)
		{
			((Grid)dg).EnterLeave = false;
			string[] colText = e.Attribute("cols").Value.Split(',');
			string[] colWidth = e.Attribute("width").Value.Split(',');
			string[] colAlign = e.Attribute("align").Value.Split(',');

			// Hide everything first; only the columns named in the lists are shown again below.
			foreach (DataGridViewColumn Col in dg.Columns)
			{ Col.Visible = false; }

			for (int i = 0; i < colText.Length; i++)
			{
				dg.Columns[i].HeaderText = colText[i];
				dg.Columns[i].SortMode = (DataGridViewColumnSortMode)nSort;
				// The align entries are DataGridViewContentAlignment numbers, for example 16 for
				// MiddleLeft, 32 for MiddleCenter and 64 for MiddleRight.
				dg.Columns[i].HeaderCell.Style.Alignment = (DataGridViewContentAlignment)Convert.ToInt32(colAlign[i]);
				dg.Columns[i].DefaultCellStyle.Alignment = (DataGridViewContentAlignment)Convert.ToInt32(colAlign[i]);
				// A width entry is "width" or "width.decimals". Appending ".0" gives a default of
				// 0 decimals: "120" becomes "120.0" and sw[1] is "0", while "120.2" becomes
				// "120.2.0" and sw[1] is "2".
				colWidth[i] += ".0";
				string[] sw = colWidth[i].Split('.');
				if (!OForm.Funcs.IsNumeric(sw[0]))
				{
					// A non-numeric width names a form control with an offset. "txt-10" splits
					// into two parts and gives the control's width minus 10; "txt--10" splits into
					// three ("txt", "", "10") and gives the width plus 10.
					string[] cod = sw[0].Split('-');
					Control ctr = dg.FindForm().Controls.Find(cod[0], true).FirstOrDefault();
					int ncod = 0;
					if (cod.Length == 2)
					{
						ncod = int.Parse(cod[1]);
					}
					else if (cod.Length == 3)
					{
						ncod = -int.Parse(cod[2]);
					}
					// A named control that cannot be found falls back to a width of 50.
					if (ctr != null)
						sw[0] = (ctr.Width - ncod).ToString();
					else
						sw[0] = "50";
				}
				// The width is raised to MinimumWidth, while visibility follows the unraised
				// value, so 0 or a negative result hides the column.
				dg.Columns[i].Width = Math.Max(Convert.ToInt32(sw[0]), dg.Columns[i].MinimumWidth);
				dg.Columns[i].Visible = Convert.ToInt32(sw[0]) > 0;

				if (dg.Columns[i].ValueType == typeof(Decimal) || dg.Columns[i].ValueType == typeof(Int32) || dg.Columns[i].ValueType == typeof(Int64) ||
					dg.Columns[i].ValueType == typeof(Double) || dg.Columns[i].ValueType == typeof(Single))
				{
					// Numeric columns get an N format with the decimals taken from the width
					// entry, for example "N2".
					dg.Columns[i].DefaultCellStyle.Format = "N" + sw[1];
				}
				// With setTag 1 every listed column's header tag holds the whole element e, not a
				// per-column description.
				if (setTag == 1)
				{ dg.Columns[i].HeaderCell.Tag = e.ToString(); }
			}
		}

		/// <summary>
		/// Builds or relabels columns from an element whose children each describe one column.
		/// xeName up to 150 characters is a name opened from ETL.Global.PathXML, a longer string is
		/// parsed as XML, and anything else must be an XElement, which is then changed in place.
		/// ETL.Global.Confirma ends false when the file cannot be opened or any step throws. nAdd 1
		/// adds new columns; nAdd 0 only updates columns that already exist.
		/// </summary>
		public static void XERowColumns(DataGridView dg, Object xeName, Int32 nAdd = 1, Int32 nSort = 0)
		{
			ETL.Global.Confirma = true;
			((Grid)dg).EnterLeave = false;
			XElement xe;
			if (xeName.GetType() == typeof(string))
			{
				if (((string)xeName).Length <= 150)
				{
					xe = OForm.Controls.OpenXElement((string)xeName, ETL.Global.PathXML);
					if (xe == null)
					{
						ETL.Global.Confirma = false;
						return;
					}
				}
				else
				{
					// A copy of the parsed element, so the attribute edits below stay local to
					// this call.
					xe = new XElement(XElement.Parse((string)xeName));
				}
			}
			else
			{
				xe = (XElement)xeName;
			}
			int nCol = 0;
			string colName = "";
			// In update mode every existing column is first hidden, sent to the last display
			// position and given an empty row tag; the listed ones then get display positions 0,
			// 1, 2 in XML order through nCol.
			int ncolsnot = dg.Columns.Count - 1;
			if (nAdd == 0)
			{
				foreach (DataGridViewColumn Col in dg.Columns)
				{
					Col.Visible = false;
					Col.DisplayIndex = ncolsnot;
					Col.HeaderCell.Tag = "<row></row>";
				}
			}
			try
			{
				foreach (XElement allcol in xe.Elements())
				{
					colName = allcol.Attribute("Name").Value;
					if (allcol.Attribute("kbtype").Value == "Boolean")
					{
						// The type attribute written here ("checkbox" or "textbox") is what
						// ColsParameters switches on.
						allcol.SetAttributeValue("type", "checkbox");
						DataGridViewCheckBoxColumn dgchk = new DataGridViewCheckBoxColumn {
							HeaderText = allcol.Attribute("Text").Value
						};
						if (nAdd == 1)
						{
							dgchk.Name = allcol.Attribute("Name").Value;
							dg.Columns.Add(dgchk);
						}
						else
						{
							if (dg.Columns.Contains(colName))
							{
								dg.Columns[colName].HeaderText = allcol.Attribute("Text").Value;
							}
							else
							{
								// In update mode a column missing from the grid is reported and
								// skipped; nCol does not advance, so later columns keep
								// consecutive display positions.
								MessageBox.Show(allcol.ToString(), "Coluna não encontrada - " + colName);
								continue;
							}
						}
					}
					else
					{
						allcol.SetAttributeValue("type", "textbox");
						if (nAdd == 1)
						{
							dg.Columns.Add(allcol.Attribute("Name").Value, allcol.Attribute("Text").Value);
						}
						else
						{
							if (dg.Columns.Contains(colName))
							{
								dg.Columns[colName].HeaderText = allcol.Attribute("Text").Value;
							}
							else
							{
								MessageBox.Show(allcol.ToString(), "Coluna não encontrada - " + colName);
								continue;
							}
						}
						// OForm.Funcs.SetNumFormats runs on the element first; a format attribute
						// present afterwards becomes the cell format.
						OForm.Funcs.SetNumFormats(allcol);
						if (allcol.Attribute("format") != null)
						{
							dg.Columns[colName].DefaultCellStyle.Format = allcol.Attribute("format").Value;
						}
					}
					// Visible defaults to true when absent, while ReadOnly below defaults to true,
					// so a column is editable only when the XML says ReadOnly="false".
					if (allcol.Attribute("Visible") != null)
						dg.Columns[colName].Visible = Convert.ToBoolean(allcol.Attribute("Visible").Value);
					else
						dg.Columns[colName].Visible = true;

					if (allcol.Attribute("ReadOnly") != null)
						dg.Columns[colName].ReadOnly = Convert.ToBoolean(allcol.Attribute("ReadOnly").Value);
					else
						dg.Columns[colName].ReadOnly = true;

					// A missing defaultvalue becomes "", which ColNullValue needs for its check; a
					// non-empty one is copied to defvalue, which ColsCreateTable turns into the
					// DataColumn default.
					if (allcol.Attribute("defaultvalue") == null)
					{ allcol.SetAttributeValue("defaultvalue", ""); }
					else if (allcol.Attribute("defaultvalue").Value != "")
					{ allcol.SetAttributeValue("defvalue", allcol.Attribute("defaultvalue").Value); }
					if (allcol.Attribute("ToolTipText") != null)
						dg.Columns[colName].ToolTipText = allcol.Attribute("ToolTipText").Value;
					dg.Columns[colName].Width = Convert.ToInt32(allcol.Attribute("Width").Value);
					// HeaderAlign is optional and falls back to TextAlign, which is required
					// because it also sets the cell alignment below.
					if (allcol.Attribute("HeaderAlign") != null)
						dg.Columns[colName].HeaderCell.Style.Alignment = (DataGridViewContentAlignment)Convert.ToInt32(allcol.Attribute("HeaderAlign").Value);
					else
						dg.Columns[colName].HeaderCell.Style.Alignment = (DataGridViewContentAlignment)Convert.ToInt32(allcol.Attribute("TextAlign").Value);

					if (allcol.Attribute("HeaderForeColor") != null)
						dg.Columns[colName].HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(allcol.Attribute("HeaderForeColor").Value);

					if (allcol.Attribute("DividerWidth") != null)
						dg.Columns[colName].DividerWidth = Convert.ToInt32(allcol.Attribute("DividerWidth").Value);
					dg.Columns[colName].DefaultCellStyle.Alignment = (DataGridViewContentAlignment)Convert.ToInt32(allcol.Attribute("TextAlign").Value);
					// kbtype names a System type, for example "Decimal" gives System.Decimal; a
					// name that does not resolve makes Type.GetType return null.
					dg.Columns[colName].ValueType = Type.GetType("System." + allcol.Attribute("kbtype").Value);
					dg.Columns[colName].SortMode = (DataGridViewColumnSortMode)nSort;
					dg.Columns[colName].DisplayIndex = nCol;
					// Drops every attribute whose name has an uppercase letter, such as Name,
					// Text, Width or TextAlign, so the stored tag keeps only all-lowercase ones
					// like kbtype, type, format, nullvalue and defaultvalue.
					var attrs = from x in allcol.Attributes() where x.Name.ToString().ToLower() != x.Name.ToString() select x;
					attrs.Remove();
					// nullvalue defaults to "0", which marks the column as required for
					// RowIsEmpty, ColNullValue and the empty-text case in CellValidating.
					if (allcol.Attribute("nullvalue") == null)
						allcol.SetAttributeValue("nullvalue", "0");
					allcol.SetAttributeValue("tag", "");
					allcol.SetAttributeValue("grid", dg.Name);
					// The cleaned element becomes the header tag that the other helpers parse.
					dg.Columns[colName].HeaderCell.Tag = allcol.ToString();
					nCol++;
				}
			}
			catch (Exception ex)
			{
				// Any exception, a missing required attribute among them, is shown with the
				// current column name as caption and stops the remaining columns.
				MessageBox.Show(ex.Message, colName);
				ETL.Global.Confirma = false;
			}
		}

		/// <summary>
		/// KeyPress handler for a text editor whose Tag holds the column XML. Backspace (char 8)
		/// passes untouched. When the whole text is selected it is cleared first, so the typed key
		/// replaces it.
		/// </summary>
		public static void TextKeyPress(Object sender, KeyPressEventArgs e)
		{
			if (e.KeyChar == 8)
				return;
			TextBox sdr = (TextBox)sender;
			if (sdr.TextLength == sdr.SelectionLength)
			{
				sdr.SelectedText = "";
			}
			XElement dgAtt = XElement.Parse(sdr.Tag.ToString());
			int ndecs = 0;
			// decimal is either a digit count or a key looked up in ETL.Global.drDecimal; without
			// the attribute 0 decimals are passed on.
			if (dgAtt.Attribute("decimal") != null)
			{
				if (OForm.Funcs.IsNumeric(dgAtt.Attribute("decimal").Value))
					ndecs = Convert.ToInt32(dgAtt.Attribute("decimal").Value);
				else
					ndecs = Convert.ToInt32(ETL.Global.drDecimal[dgAtt.Attribute("decimal").Value]);
			}

			FragsComps.KeyBoard.TextKeyPress(e, sdr.Text, dgAtt.Attribute("kbtype").Value, ndecs, sdr.SelectionStart);
		}

		/// <summary>
		/// Validates the text typed into the current cell against its column XML. It returns at
		/// once when EnterLeave is off, the cell is read-only or boolean, not being edited, or
		/// edited by something other than a text box editor. Setting e.Cancel rejects the value,
		/// and CancelEdit restores the cell's previous value.
		/// </summary>
		public static void CellValidating(Object sender, DataGridViewCellValidatingEventArgs e)
		{
			Grid dg = (Grid)sender;
			if (!dg.EnterLeave)
			{
				return;
			}
			if (dg.CurrentCell.ReadOnly)
				return;
			if (dg.CurrentCell.FormattedValueType == typeof(Boolean))
				return;

			if (!dg.CurrentCell.IsInEditMode)
				return;

			if (dg.EditingControl.GetType() != typeof(DataGridViewTextBoxEditingControl))
				return;
			var sdr = (TextBox)dg.EditingControl;
			XElement dgAtt = new XElement(XElement.Parse(sdr.Tag.ToString()));
			// A Get child without a manual attribute means the typed value must be found through
			// ReadTable.
			bool sqerror = dgAtt.Element("Get") != null && dgAtt.Element("Get").Attribute("manual") == null;

			if (sdr.Text == "")
			{
				// For empty text a callleave method is looked up on the form. Only non-public
				// instance methods match, with the name case-insensitive; it takes the current row
				// and returns true to reject. A missing method gives null here, CreateDelegate
				// then throws, and the catch rejects the edit.
				if (dgAtt.Attribute("callleave") != null)
				{
					try
					{
						MethodInfo methodInfo = sdr.FindForm().GetType().GetMethod(dgAtt.Attribute("callleave").Value, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase);
						var del = (Func<DataGridViewRow, bool>)Delegate.CreateDelegate(typeof(Func<DataGridViewRow, bool>), sdr.FindForm(), methodInfo);
						e.Cancel = del(dg.CurrentRow);
						if (e.Cancel)
						{
							return;
						}
						dgAtt = XElement.Parse(sdr.Tag.ToString());
					}
					catch
					{
						dg.CancelEdit();
						e.Cancel = true;
					}
				}
				else
				{
					// Without callleave, empty text in a required column (nullvalue "0") reverts
					// the cell; in an optional column the empty value is kept.
					if (dgAtt.Attribute("nullvalue").Value == "0")
					{
						dg.CancelEdit();
					}
				}
				return;
			}
			string unformat = "";
			if (dgAtt.Attribute("unformat") != null)
			{
				unformat = dgAtt.Attribute("unformat").Value;
				// With an unformat attribute the text is reformatted through
				// FragsComps.KeyBoard.FormataDados, and an empty result rejects the value.
				sdr.Text = FragsComps.KeyBoard.FormataDados(sdr.Text,
								  dgAtt.Attribute("format").Value,
								  dgAtt.Attribute("kbtype").Value,
								  unformat);

				e.Cancel = sdr.Text == "";
				if (e.Cancel)
				{
					dg.CancelEdit();
					return;
				}
			}

			// The checks below run only when the text differs from what the cell already shows, so
			// leaving an unchanged cell triggers no lookup or callback.
			if (sdr.Text != dg.CurrentCell.FormattedValue.ToString())
			{
				if (sqerror)
				{
					e.Cancel = !ReadTable(sdr, dg);
					// The Tag is parsed again after the lookup so that a msg written into it
					// meanwhile is shown once, then cleared and stored back.
					dgAtt = new XElement(XElement.Parse(sdr.Tag.ToString()));
					if (e.Cancel)
					{
						if (dgAtt.Attribute("msg") != null && dgAtt.Attribute("msg").Value != "")
						{
							MessageBox.Show(dgAtt.Attribute("msg").Value, sdr.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.None);
							dgAtt.Attribute("msg").Value = "";
							sdr.Tag = dgAtt.ToString();
						}
						dg.CancelEdit();
					}
				}
				else if (sdr.Text == new string('\'', sdr.Text.Length))
				{
					sdr.Text = "";
					e.Cancel = true;
					dg.CancelEdit();
				}
				else if ("Decimal,Double,Single,Float".Contains(dgAtt.Attribute("kbtype").Value) & sdr.Text == ",")
				{
					e.Cancel = true;
					dg.CancelEdit();
				}
				else if (dgAtt.Attribute("callout") != null && dgAtt.Attribute("callout").Value != "")
				{
					// The callout method is a non-public instance method of the form called with
					// the text box and current row; it must return a Boolean, and false rejects
					// the value.
					e.Cancel = !(Boolean)sdr.FindForm().GetType().
						InvokeMember(dgAtt.Attribute("callout").Value, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod, null, sdr.FindForm(), new object[] { sdr, dg.CurrentRow });
					if (e.Cancel)
					{
						var dgAttx = new XElement(XElement.Parse(sdr.Tag.ToString()));
						if (dgAttx.Attribute("msg") != null && dgAttx.Attribute("msg").Value != "")
						{
							MessageBox.Show(dgAttx.Attribute("msg").Value, sdr.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.None);
							dgAttx.Attribute("msg").Value = "";
							sdr.Tag = dgAttx.ToString();
						}
						dg.CancelEdit();
					}
				}
			}
			// Numeric text passes through FragsComps.KeyBoard.ClearValue with the unformat value,
			// whether or not the value was rejected.
			if (sdr.Text != "" && "Decimal,Double,Single,Float".Contains(dgAtt.Attribute("kbtype").Value))
			{
				sdr.Text = FragsComps.KeyBoard.ClearValue(sdr.Text, unformat);
			}
			Galdenix.Button btBrowse = (Galdenix.Button)dg.FindForm().Controls["Browse"];
			// The Browse button, on the forms that have one, stays visible only after a rejected
			// value on a column that offers a browse list.
			if (btBrowse != null && !e.Cancel)
			{
				btBrowse.Visible = false;
			}
			else if (btBrowse != null && dgAtt.Element("Browse") != null)
			{
				btBrowse.Visible = true;
			}
			// The global Enter and Shift flags are reset after every validation that gets this
			// far.
			ETL.Global.KeyEnter = false;
			ETL.Global.KeyShift = false;
		}

		/// <summary>
		/// Leave handler: hides a form-level control named Browse when there is one.
		/// </summary>
		public static void TextLeave(Object sender, EventArgs e)
		{
			Control ctr = (Control)sender;
			if (ctr.FindForm().Controls["Browse"] != null)
			{
				ctr.FindForm().Controls["Browse"].Visible = false;
			}
		}

		/// <summary>
		/// Runs CellValidating directly for the current cell and returns true when the value was
		/// rejected. The event args come from the first non-public constructor of
		/// DataGridViewCellValidatingEventArgs, called with column index, row index and the cell
		/// value. Only Tab and Return move focus afterwards; other keys just get the result.
		/// </summary>
		public static Boolean ExecValidating(DataGridViewTextBoxEditingControl T, Keys KeyValidating)
		{
			ConstructorInfo cstrMethodInfo1 = typeof(DataGridViewCellValidatingEventArgs)
				.GetConstructors(BindingFlags.NonPublic | BindingFlags.Instance)[0];

			var cell = T.EditingControlDataGridView.CurrentCell;
			DataGridViewCellValidatingEventArgs e = (DataGridViewCellValidatingEventArgs)cstrMethodInfo1
				.Invoke(new object[] { cell.ColumnIndex, cell.RowIndex, cell.Value });

			CellValidating(T.EditingControlDataGridView, e);

			string tag = T.Tag.ToString();
			XElement dgAtt = new XElement(XElement.Parse(tag));

			// callleave is removed from the stored Tag after a run. Only a rejection without a
			// focusnfound target puts the original Tag back, keeping callleave for the next try.
			string callleave = dgAtt.Attribute("callleave")?.Value ?? string.Empty;
			if (callleave != "")
			{
				dgAtt.Attribute("callleave").Remove();
				T.Tag = dgAtt.ToString();
			}

			if (e.Cancel)
			{
				if ((KeyValidating == Keys.Tab) | (KeyValidating == Keys.Return))
				{
					// On rejection focusnfound names the column to jump to; otherwise focus stays
					// on the refused cell.
					if (dgAtt.Attribute("focusnfound") != null && dgAtt.Attribute("focusnfound").Value != "")
					{
						Funcs.SetGoFocus((Grid)cell.DataGridView, new int[] { cell.ColumnIndex, cell.RowIndex }, dgAtt.Attribute("focusnfound").Value);
					}
					else
					{
						T.Tag = tag;
						// Mono's CancelEdit ends the edit and takes the editor away: the grid keeps the focus
						// on the refused cell then, so the next key or click edits a cell again.
						if (cell.IsInEditMode) T.Focus(); else cell.DataGridView.Focus();
					}
				}
			}
			else
			{
				if ((KeyValidating == Keys.Tab) | (KeyValidating == Keys.Return))
				{
					// On success focusfound names the target column; otherwise SetNextColumn moves
					// forward. An exception while moving turns the result into a rejection.
					if (dgAtt.Attribute("focusfound") != null && dgAtt.Attribute("focusfound").Value != "")
					{
						try
						{
							Funcs.SetGoFocus((Grid)cell.DataGridView, new int[] { cell.ColumnIndex, cell.RowIndex }, dgAtt.Attribute("focusfound").Value);
						}
						catch
						{
							e.Cancel = true;
						}
					}
					else
					{
						try
						{
							Funcs.SetNextColumn((Grid)cell.DataGridView, new int[] { cell.ColumnIndex, cell.RowIndex }, true);
						}
						catch
						{
							e.Cancel = true;
						}
					}
				}
			}
			return e.Cancel;
		}

		/// <summary>
		/// Moves the current cell to the next (forback true) or previous editable visible column;
		/// cell holds column index then row index, and its row entry is changed in place. When no
		/// such column is left it wraps to the first or last editable column, stepping to the next
		/// row or running the grid's rowvalidating callback on the last row. At least one editable
		/// visible column must exist, or First or Last throws.
		/// </summary>
		public static void SetNextColumn(Grid dg, int[] cell, Boolean forback)
		{
			int lastrow = dg.Rows.Count - 1;
			dg.EndEdit();
			DataGridViewColumn nextCol;
			if (forback)
			{
				// Picks the first match in the Grid's VisibleColumns order whose display position
				// lies beyond the current one.
				nextCol = dg.VisibleColumns.FirstOrDefault(c => !c.ReadOnly && c.DisplayIndex > dg.Columns[cell[0]].DisplayIndex);
			}
			else
			{
				nextCol = dg.VisibleColumns.LastOrDefault(c => !c.ReadOnly && c.DisplayIndex < dg.Columns[cell[0]].DisplayIndex);
			}
			if (nextCol != null)
			{
				dg.CurrentCell = dg[nextCol.Index, cell[1]];
			}
			else
			{
				// No editable column left in this row: wrap around to the first one (or, going
				// back, to the last one).
				var editable = dg.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible && !c.ReadOnly).OrderBy(c => c.DisplayIndex);
				nextCol = forback ? editable.First() : editable.Last();
				// The wrap compares column indexes, not display positions. With editable A(0),
				// B(1), C(2), going forward from C on row 3 of 5 wraps to A; 0 is less than 2 and
				// row 3 is not the last, so the cell becomes A on row 4.
				if (nextCol.Index > cell[0])
				{
					if (cell[1] >= lastrow)
					{
						cell[1] = dg.Rows.Count - 1;
					}
					dg.CurrentCell = dg[nextCol.Index, cell[1]];
				}
				else if (cell[1] >= lastrow)
				{
					// On the last row the grid's Tag XML may name a rowvalidating method of the
					// form, called with the grid and a DataGridViewCellCancelEventArgs; setting
					// Cancel there stops the move.
					var scrosstag = new XElement(XElement.Parse(dg.Tag.ToString()));
					if (scrosstag.Attribute("rowvalidating") != null)
					{
						string s = scrosstag.Attribute("rowvalidating").Value;
						DataGridViewCellCancelEventArgs e = new DataGridViewCellCancelEventArgs(dg.CurrentCell.ColumnIndex, dg.CurrentCell.RowIndex);
						dg.FindForm().GetType().InvokeMember(s, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod, null, dg.FindForm(), new object[] { dg, e });
						if (e.Cancel)
						{
							return;
						}
					}
					if (nextCol.Index < cell[0])
					{
						// Rows.Count is read again here, so a row added during the callback
						// becomes the target row.
						cell[1] = dg.Rows.Count - 1;
					}
					dg.CurrentCell = dg[nextCol.Index, cell[1]];
				}
				else
				{
					if (nextCol.Index < cell[0])
					{
						cell[1]++;
					}
					dg.CurrentCell = dg[nextCol.Index, cell[1]];
				}
			}
			dg.CurrentCell.Selected = true;
		}

		/// <summary>
		/// Jumps to the column named by gofocus: on the same row when that column's index lies
		/// right of the current one, otherwise on the next row. Past the last row it lands on the
		/// last row in the first displayed cell's column. An unknown name makes Columns return null
		/// and nothing moves.
		/// </summary>
		public static void SetGoFocus(Grid dg, int[] cell, string gofocus)
		{
			int lastrow = dg.Rows.Count - 1;
			DataGridViewColumn nextCol = dg.Columns[gofocus];
			if (nextCol != null)
			{
				if (nextCol.Index > cell[0])
				{
					dg.CurrentCell = dg[nextCol.Index, cell[1]];
				}
				else
				{
					cell[1]++;
					if (cell[1] <= lastrow)
					{
						dg.CurrentCell = dg[nextCol.Index, cell[1]];
					}
					else
					{
						dg.CurrentCell = dg[dg.FirstDisplayedCell.ColumnIndex, lastrow];
					}
				}
				dg.CurrentCell.Selected = true;
			}
		}

		/// <summary>
		/// Tells whether row R holds nothing in its required columns (tag nullvalue "0"); every
		/// tagged column's XML must carry nullvalue. Values are compared to V by reference, so null
		/// or the single DBNull.Value instance work as V. A boolean cell counts as filled only when
		/// it is true: with V as DBNull.Value, a row where Qty is DBNull and Active is false is
		/// empty.
		/// </summary>
		public static Boolean RowIsEmpty(Grid sender, int R, Object V = null)
		{
			Boolean isEmpty = true;
			var cols = (from DataGridViewColumn Col in sender.Columns.Cast<DataGridViewColumn>().ToList()
						where Col.HeaderCell.Tag != null &&
						XElement.Parse(Col.HeaderCell.Tag.ToString()).Attribute("nullvalue").Value == "0"
						orderby Col.DisplayIndex
						select Col);
			foreach (DataGridViewColumn Col in cols)
			{
				if (sender.Rows[R].Cells[Col.Index].FormattedValueType == typeof(bool))
				{
					if(sender.Rows[R].Cells[Col.Index].Value != V)
					{
						if ((bool)sender.Rows[R].Cells[Col.Index].Value)
						{
							isEmpty = false;
							break;
						}
					}
				}
				else if (sender.Rows[R].Cells[Col.Index].Value != V)
				{
					isEmpty = false;
					break;
				}
			}
			return isEmpty;
		}

		/// <summary>
		/// Enter handling for a grid without a data source. If a next row exists and its first
		/// visible cell is blank, focus goes there; on the last row with the first visible cell
		/// filled, a row is appended and focused. Rows.Add throws on a data-bound grid.
		/// </summary>
		public static void EnterInCell(Grid dg)
		{
			int row = dg.CurrentRow.Index;
			DataGridViewColumn col = dg.Columns.GetFirstColumn(DataGridViewElementStates.Visible);
			if (dg.RowCount - 1 > row)
			{
				if (dg.Rows[row + 1].Cells[col.Index].FormattedValue.ToString() == "")
				{
					dg.CurrentCell = dg[col.Index, row + 1];
				}
			}
			else if (dg.Rows[row].Cells[col.Index].FormattedValue.ToString() != "")
			{
				dg.Rows.Add(1);
				dg.CurrentCell = dg[col.Index, row + 1];
			}
		}

		/// <summary>
		/// Enter handling for a grid bound to a DataTable. On a following row it goes to the first
		/// visible column when that row's first cell is blank, else stays in the same column. On a
		/// filled last row it first asks ColNullValue for a required cell still DBNull; a visible
		/// one is reported and focused, a hidden one blocks silently, and with none a new table row
		/// is added.
		/// </summary>
		public static void EnterInDataCell(Grid dg)
		{
			int row = dg.CurrentRow.Index;
			DataGridViewColumn col = dg.Columns.GetFirstColumn(DataGridViewElementStates.Visible);
			if (dg.RowCount - 1 > row)
			{
				if (dg.Rows[row + 1].Cells[col.Index].FormattedValue.ToString() == "")
				{
					dg.CurrentCell = dg[col.Index, row + 1];
				}
				else
				{
					dg.CurrentCell = dg[dg.CurrentCell.ColumnIndex, row + 1];
				}
			}
			else if (dg.Rows[row].Cells[col.Index].FormattedValue.ToString() != "")
			{
				var colnav = ColNullValue(dg, row, DBNull.Value);
				if (colnav != null)
				{
					if (colnav.Visible)
					{
						MessageBox.Show("Necessário informar", colnav.OwningColumn.HeaderText);
						dg.CurrentCell = colnav;
					}
				}
				else
				{
					((DataTable)dg.DataSource).Rows.Add(((DataTable)dg.DataSource).NewRow());
					dg.CurrentCell = dg[col.Index, row + 1];
				}
			}
		}

		/// <summary>
		/// Returns the first cell, in display order, of row R whose column is required (nullvalue
		/// "0") without a default (defaultvalue "") and whose value is V by reference; null when
		/// there is none. Both attributes must be in every tagged column's XML.
		/// </summary>
		public static DataGridViewCell ColNullValue(Grid sender, int R, Object V = null)
		{
			DataGridViewCell cell = null;
			var cols = (from DataGridViewColumn Col in sender.Columns.Cast<DataGridViewColumn>().ToList()
						where Col.HeaderCell.Tag != null &&
						XElement.Parse(Col.HeaderCell.Tag.ToString()).Attribute("nullvalue").Value == "0" &&
						XElement.Parse(Col.HeaderCell.Tag.ToString()).Attribute("defaultvalue").Value == ""
						orderby Col.DisplayIndex
						select Col);
			foreach (DataGridViewColumn Col in cols)
			{
				if (sender.Rows[R].Cells[Col.Index].Value == V)
				{
					cell = sender.Rows[R].Cells[Col.Index];
					break;
				}
			}
			return cell;
		}

		/// <summary>
		/// Locks user resizing, adding and deleting and turns off automatic sizing. DoubleBuffered
		/// is protected on Control, so it is set through reflection with NonPublic and SetProperty.
		/// </summary>
		public static void DGInit(Grid dg)
		{
			dg.AllowUserToAddRows = false;
			dg.AllowUserToDeleteRows = false;
			dg.AllowUserToResizeRows = false;
			dg.AllowUserToResizeColumns = false;
			dg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None;
			dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
			dg.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			dg.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			dg.GetType().InvokeMember("DoubleBuffered", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.SetProperty, null, dg, new object[] { true });
		}

		/// <summary>
		/// Looks up the value typed into a cell using the Get element of Ctr's Tag and returns
		/// whether it is accepted. GetQuery gives the SQL in query[0], empty meaning none, and
		/// comma-separated parameter fields in query[1]. A field that is a grid column uses the
		/// current row's edited text, with MaxLength required in that column's tag, or, when blank,
		/// a same-named form control. Other fields use form controls only, and names matching
		/// nothing are skipped.
		/// </summary>
		public static Boolean ReadTable(Control Ctr, DataGridView dg)
		{
			XElement tagAtt = new XElement(XElement.Parse(Ctr.Tag.ToString()));
			XElement xpSearch = tagAtt.Element("Get");
			string[] query = DBSQL.Funcs.GetQuery(Ctr.FindForm().Name, xpSearch.Attribute("query").Value, xpSearch.Attribute("number").Value);
			if (query[0] == "")
			{
				return false;
			}
			DataTable dt = new DataTable();
			if (tagAtt.Element("Get").Attribute("local") != null)
			{
				query[0] = DBSQL.Funcs.DoisPontosToParameters(query[0]);
			}
			Form fr = dg.FindForm();

			List<Control> ctrls = new List<Control>();
			string[] sfields = query[1].Split(',');
			int i = dg.CurrentCell.RowIndex;
			foreach (string cf in sfields)
			{
				if (dg.Columns[cf] != null)
				{
					int icol = dg.Columns[cf].Index;
					TextBox tbx = new TextBox
					{
						Name = cf,
						Tag = dg.Columns[cf].HeaderCell.Tag.ToString(),
						Text = dg[icol, i].EditedFormattedValue.ToString()
					};
				
					if (tbx.Text != "")
					{
						XElement xe = new XElement(XElement.Parse(tbx.Tag.ToString()));
						var xat = xe.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
						tbx.MaxLength = Convert.ToInt32(xat.Value);
						ctrls.Add(tbx);
					}
					else
					{
						var c = fr.Controls.Find(cf, true).FirstOrDefault();
						if (c != null)
						{
							ctrls.Add(c);
						}
						else
						{
							ctrls.Add(tbx);
						}
					}
				}
				else
				{
					var c = fr.Controls.Find(cf, true).FirstOrDefault();
					if (c != null)
					{
						ctrls.Add(c);
					}
				}
			}
			List<SqlParameter> arParameters;
			Boolean ReturnOk;
			// Only a "sqlserver" database is queried; otherwise dt stays empty and the result
			// follows the not-found path.
			if (ETL.Global.CurDB.ToLower() == "sqlserver")
			{
				arParameters = new List<SqlParameter>();
				DBSQL.Funcs.CtrlsParameters(ctrls, arParameters);
				dt = DBSQL.Funcs.DTReturn(arParameters, query[0]);
			}
			if (dt.Rows.Count > 0)
			{
				// With callfound, a method taking more than one parameter gets (Ctr, dt) and fills
				// the row itself; otherwise the first result row is copied into same-named cells
				// before it gets (Ctr). Any exception, a missing method included, gives false.
				if (xpSearch.Attribute("callfound") != null && xpSearch.Attribute("callfound").Value != "")
				{
					try
					{
						string sfound = xpSearch.Attribute("callfound").Value;
						MethodInfo methodInfo = fr.GetType().GetMethod(sfound, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod);
						if (methodInfo.GetParameters().Length > 1)
						{
							ReturnOk = (Boolean)methodInfo.Invoke(fr, new object[] { Ctr, dt });
						}
						else
						{
							foreach (DataColumn cl in dt.Columns)
							{
								dg.CurrentRow.Cells[cl.ColumnName].Value = dt.Rows[0][cl.ColumnName];
							}
							ReturnOk = (Boolean)methodInfo.Invoke(fr, new object[] { Ctr });
						}
					}
					catch (Exception)
					{
						ReturnOk = false;
					}
				}
				else
				{
					// Without callfound the first result row is copied into the current row, so
					// every result column needs a same-named grid column, and Ctr's text comes
					// from the result column named like Ctr.
					foreach (DataColumn cl in dt.Columns)
					{
						dg.CurrentRow.Cells[cl.ColumnName].Value = dt.Rows[0][cl.ColumnName];
					}
					Ctr.Text = dt.Rows[0][Ctr.Name].ToString();
					ReturnOk = true;
				}
			}
			else
			{
				// Not found: callnfound "true" accepts anyway, another name calls that form method
				// with (Ctr, dt) for the answer, and no callnfound rejects.
				if (xpSearch.Attribute("callnfound") != null && xpSearch.Attribute("callnfound").Value != "")
				{
					if (xpSearch.Attribute("callnfound").Value != "true")
					{
						try
						{
							ReturnOk = (Boolean)Ctr.FindForm().GetType().
								InvokeMember(xpSearch.Attribute("callnfound").Value, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase | BindingFlags.InvokeMethod, 
								null, Ctr.FindForm(), new object[] { Ctr, dt });
						}
						catch (Exception)
						{
							ReturnOk = false;
						}
					}
					else
					{
						ReturnOk = true;
					}
				}
				else
				{
					ReturnOk = false;
				}
			}
			return ReturnOk;
		}

		/// <summary>
		/// Runs the query of the Browse element in Ctr's Tag, with parameters gathered the same way
		/// as in ReadTable, and returns the rows. It returns null when GetQuery yields no SQL, and
		/// it queries without checking ETL.Global.CurDB.
		/// </summary>
		public static DataTable ReadTableBrowse(Control Ctr, DataGridView dg)
		{
			XElement tagAtt = new XElement(XElement.Parse(Ctr.Tag.ToString()));

			XElement xpSearch = tagAtt.Element("Browse");
			string[] query = DBSQL.Funcs.GetQuery(Ctr.FindForm().Name, xpSearch.Attribute("query").Value, xpSearch.Attribute("number").Value);
			if (query[0] == "")
			{
				return null;
			}
			DataTable dt = new DataTable();
			if (xpSearch.Attribute("local") != null)
			{
				query[0] = DBSQL.Funcs.DoisPontosToParameters(query[0]);
			}
			Form fr = Ctr.FindForm();
			List<Control> ctrls = new List<Control>();
			string[] sfields = query[1].Split(',');
			int i = dg.CurrentCell.RowIndex;
			foreach (string cf in sfields)
			{
				if (dg.Columns[cf] != null)
				{
					int icol = dg.Columns[cf].Index;
					TextBox tbx = new TextBox
					{
						Name = cf,
						Tag = dg.Columns[cf].HeaderCell.Tag.ToString(),
						Text = dg[icol, i].EditedFormattedValue.ToString()
					};

					if (tbx.Text != "")
					{
						XElement xe = new XElement(XElement.Parse(tbx.Tag.ToString()));
						var xat = xe.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
						tbx.MaxLength = Convert.ToInt32(xat.Value);
						ctrls.Add(tbx);
					}
					else
					{
						var c = fr.Controls.Find(cf, true).FirstOrDefault();
						if (c != null)
						{
							ctrls.Add(c);
						}
						else
						{
							ctrls.Add(tbx);
						}
					}
				}
				else
				{
					var c = fr.Controls.Find(cf, true).FirstOrDefault();
					if (c != null)
					{
						ctrls.Add(c);
					}
				}
			}

			List<SqlParameter> arParameters = new List<SqlParameter>();
			DBSQL.Funcs.CtrlsParameters(ctrls, arParameters);
			dt = DBSQL.Funcs.DTReturn(arParameters, query[0]);
			return dt;
		}

		/// <summary>
		/// Returns the tagged columns, in display order, whose XECol.Attribute value for the
		/// attribute named Tag contains any of Arg, ignoring case. It is a substring test, so "1"
		/// also matches "12". The query is lazy and reruns on each enumeration.
		/// </summary>
		public static IEnumerable<DataGridViewColumn> SelectCols(DataGridView obGrade, String Tag, params String[] Arg)
		{
			return (from Col in (from DataGridViewColumn Col in obGrade.Columns.OfType<DataGridViewColumn>().ToList()
									 where Col.HeaderCell.Tag != null &&
									 (from Xs in Arg
									  where XECol.Attribute(Col, Tag).ToLower().Contains(Xs.ToLower())
									  select Xs).Any()
									 select Col)
						orderby Col.DisplayIndex
						select Col);
		}

		public static void ShowBrowse(DataGridViewTextBoxEditingControl sender, XElement xstyle, DataTable dtbrowse = null)
		{
			var sq = (Grid)sender.EditingControlDataGridView;
			var xcol = new XElement(XElement.Parse(sender.Tag.ToString()));
			// String columns get a trailing % before the query, as a LIKE wildcard; it is trimmed
			// again only when the rows are read here.
			if (xcol.Attribute("kbtype").Value == "String" & !sender.Text.Contains('%')) { sender.Text += "%"; }
			DataTable dtb = new DataTable();
			if (dtbrowse != null)
			{
				dtb = dtbrowse;
			}
			else
			{
				dtb = ReadTableBrowse(sender, sq);
				sender.Text = sender.Text.TrimEnd('%');
			}
			// The form Tag is reset to choice='false' before the dialog; after it, choice "true"
			// means a row was taken and focus moves on.
			sq.FindForm().Tag = "<row choice='false' />";
			// No rows, or no query: the edit is cancelled and no dialog opens.
			if (dtb == null || dtb.Rows.Count == 0)
			{
				sq.CancelEdit();
				xcol.Element("Browse").SetAttributeValue("choice", "false");
				sender.Tag = xcol.ToString();
				return;
			}
			xcol.Element("Browse").SetAttributeValue("choice", "false");
			ETL.ETLBrowse bw = new ETL.ETLBrowse() { ShowInTaskbar = false };
			bw.ShowBrowse(sender, xstyle, dtb);
			bw.Dispose();
			XElement rowtag = XElement.Parse(sq.FindForm().Tag.ToString());
			Boolean rowbrowsechoice = (rowtag.Attribute("choice").Value == "true");
			if (rowbrowsechoice)
			{
				// The row comes from the editing control, the column from the current cell.
				int[] cell = new int[] { sq.CurrentCell.ColumnIndex, sender.EditingControlRowIndex };
				if (xcol.Attribute("focusfound") != null)
				{
					Funcs.SetGoFocus(sq, cell, xcol.Attribute("focusfound").Value);
				}
				else
				{
					Funcs.SetNextColumn(sq, cell, true);
				}
			}
			else
			{
				sq.CancelEdit();
				// The column's message tells of a picked row the form refused; Esc picked none.
				if (bw.DialogResult == DialogResult.OK && xcol.Attribute("msg") != null && xcol.Attribute("msg").Value != "")
				{
					MessageBox.Show(xcol.Attribute("msg").Value, sq.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.None);
					xcol.Attribute("msg").Value = "";
					sender.Tag = xcol.ToString();
				}
			}

		}

		/// <summary>
		/// Fills summary row Row from the DataTable, for columns by their math tag. "1" sums
		/// non-DBNull values, "2" counts them and "3" counts distinct non-empty values; counts are
		/// shown with "N0". A math "1" cell's format must be "N" plus digits, or the conversion
		/// throws.
		/// </summary>
		public static void SumRowsCols(DataGridView obGrade, DataTable dt, int Row)
		{
			IEnumerable<DataGridViewColumn> Cols;
			decimal nVal;
			Cols = SelectCols(obGrade, "math", "1");
			foreach (DataGridViewColumn Col in Cols)
			{
				EnumerableRowCollection<DataRow> Coldt = dt.AsEnumerable().Where(dr => (!(dr[Col.Name] is DBNull)));
				int nroundto = 2;
				if (obGrade.Rows[Row].Cells[Col.Name].Style.Format.StartsWith("N"))
				{
					string formt = obGrade.Rows[Row].Cells[Col.Name].Style.Format.TrimStart('N');
					nroundto = Convert.ToInt32(formt);
				}
				nVal = 0.00m;
				if (Coldt.Any())
				{
					nVal = Coldt.Sum(dr => Convert.ToDecimal(dr[Col.Name]));
				}
				obGrade.Rows[Row].Cells[Col.Name].Value = nVal;
			}
			Cols = SelectCols(obGrade, "math", "2");
			foreach (DataGridViewColumn Col in Cols)
			{
				EnumerableRowCollection<DataRow> Coldt = dt.AsEnumerable().Where(dr => (!(dr[Col.Name] is DBNull)));
				nVal = decimal.Zero;
				if (Coldt.Any())
				{
					nVal = Coldt.Count();
				}
				obGrade.Rows[Row].Cells[Col.Name].Value = nVal;
				obGrade.Rows[Row].Cells[Col.Name].Style.Format = "N0";
			}
			Cols = SelectCols(obGrade, "math", "3");
			// With a RowFilter set, the distinct count runs over every row of dt; without one it
			// runs over DefaultView.ToTable(true, column), already distinct.
			if (dt.DefaultView.RowFilter != "")
			{
				foreach (DataGridViewColumn Col in Cols)
				{
					var dvCol = (from dr in dt.AsEnumerable()
								 where !(dr[Col.Name] is DBNull) && dr[Col.Name].ToString() != ""
								 select dr.Field<Object>(Col.Name)).Distinct();
					obGrade.Rows[Row].Cells[Col.Name].Value = dvCol.Count();
					obGrade.Rows[Row].Cells[Col.Name].Style.Format = "N0";
				}
			}
			else
			{
				foreach (DataGridViewColumn Col in Cols)
				{
					var dvCol = (from dr in dt.DefaultView.ToTable(true, Col.Name).AsEnumerable()
								 where !(dr[Col.Name] is DBNull) && dr[Col.Name].ToString() != ""
								 select dr.Field<Object>(Col.Name)).Distinct();
					obGrade.Rows[Row].Cells[Col.Name].Value = dvCol.Count();
					obGrade.Rows[Row].Cells[Col.Name].Style.Format = "N0";
				}
			}
		}

		/// <summary>
		/// Same totals taken from the grid itself: only rows whose Index is greater than Row count,
		/// so the summary row sits above its details. Sums round to the decimals of the cell's N
		/// format, defaulting to 2.
		/// </summary>
		public static void SumRowsCols(DataGridView obGrade, int Row)
		{
			IEnumerable<DataGridViewColumn> Cols;
			decimal nVal;
			Cols = SelectCols(obGrade, "math", "1");
			foreach (DataGridViewColumn Col in Cols)
			{
				List<DataGridViewRow> rows = (from DataGridViewRow r in obGrade.Rows.Cast<DataGridViewRow>()
											  where r.Index > Row && r.Cells[Col.Name].Value != null
											  select r).ToList();
				int nroundto = 2;
				if (obGrade.Rows[Row].Cells[Col.Name].Style.Format.StartsWith("N"))
				{
					string formt = obGrade.Rows[Row].Cells[Col.Name].Style.Format.TrimStart('N');
					nroundto = Convert.ToInt32(formt);
				}
				nVal = 0.00m;
				if (rows.Any())
				{
					nVal = rows.Sum(dr => Convert.ToDecimal(dr.Cells[Col.Name].Value));
				}
				// Decimal.Round rounds half to even: with format "N3", 1.2345 plus 2 gives 3.2345,
				// stored as 3.234.
				obGrade.Rows[Row].Cells[Col.Name].Value = Decimal.Round(nVal, nroundto);
			}

			Cols = SelectCols(obGrade, "math", "2");
			foreach (DataGridViewColumn Col in Cols)
			{
				List<DataGridViewRow> rows = (from DataGridViewRow r in obGrade.Rows.Cast<DataGridViewRow>()
											  where r.Index > Row && r.Cells[Col.Name].Value != null
											  select r).ToList();
				Int32 nVal2 = 0;
				if (rows.Any())
				{
					nVal2 = rows.Count();
				}
				obGrade.Rows[Row].Cells[Col.Name].Value = nVal2;
				obGrade.Rows[Row].Cells[Col.Name].Style.Format = "N0";
			}

			Cols = SelectCols(obGrade, "math", "3");
			foreach (DataGridViewColumn Col in Cols)
			{
				var dvCol = (from DataGridViewRow r in obGrade.Rows.Cast<DataGridViewRow>()
							 where r.Index > Row && r.Cells[Col.Name].Value != null && r.Cells[Col.Name].Value.ToString() != ""
							 select r.Cells[Col.Name].Value).Distinct();
				obGrade.Rows[Row].Cells[Col.Name].Value = dvCol.Count();
				obGrade.Rows[Row].Cells[Col.Name].Style.Format = "N0";
			}
		}

		/// <summary>
		/// Sets one parameter "@" plus the column name for each column index. An existing parameter
		/// of that name is reused, so repeated calls refresh the values; a new one starts as
		/// DBNull. A type other than textbox or checkbox keeps the value it already had.
		/// </summary>
		public static void ColsParameters(DataGridViewRow dgr, List<Int32> Cols, List<SqlParameter> Pars)
		{
			foreach (var Col in Cols)
			{
				XElement dgAtt = XElement.Parse(dgr.Cells[Col].OwningColumn.HeaderCell.Tag.ToString());
				string fieldName = "@" + dgr.Cells[Col].OwningColumn.Name;
				var pr = Pars.FirstOrDefault(p => p.ParameterName == fieldName);
				if (pr == null)
				{
					pr = new SqlParameter(fieldName, DBNull.Value);
					Pars.Add(pr);
				}
				switch (dgAtt.Attribute("type").Value)
				{
					case "textbox":
						pr.Value = XECol.DBCellValue(dgr.Cells[Col]);
						break;
					case "checkbox":
						if (dgAtt.Attribute("kbtype").Value == "Boolean")
						{
							pr.Value = Convert.ToBoolean(dgr.Cells[Col].Value);
						}
						else
						{
							// A checkbox column whose kbtype is not Boolean is sent as Int32.
							pr.Value = Convert.ToInt32(dgr.Cells[Col].Value);
						}
						break;
					default:
						break;
				}
			}
		}

		/// <summary>
		/// Builds an empty DataTable with one column per grid column from the header tag XML: the
		/// type comes from dbtype when non-empty, else kbtype. A type name that does not resolve
		/// skips the column. With usealias an aliasins attribute renames it, and resulting names
		/// must be unique, since a duplicate makes Add throw.
		/// </summary>
		public static DataTable ColsCreateTable(IEnumerable<DataGridViewColumn> Cols, Boolean usealias = false)
		{
			DataTable dt = new DataTable();
			foreach (DataGridViewColumn Col in Cols)
			{
				XElement tag = new XElement(XElement.Parse(Col.HeaderCell.Tag.ToString()));
				string stype = string.IsNullOrEmpty(tag.Attribute("dbtype")?.Value) ? tag.Attribute("kbtype").Value
					: tag.Attribute("dbtype").Value;
				Type dtype = Type.GetType("System." + stype);
				if (dtype != null)
				{
					string colname = Col.Name;
					if (!usealias)
						dt.Columns.Add(colname, dtype);
					else
					{
						if (tag.Attribute("aliasins") != null)
						{
							colname = tag.Attribute("aliasins").Value;
						}
						dt.Columns.Add(colname, dtype);
					}
					try
					{
						var fn = tag.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
						// Convert.ToInt32 of a null string gives 0, so a tag without MaxLength
						// yields 0.
						int maxLen = Convert.ToInt32(fn?.Value);
						if (stype == "String")
						{
							dt.Columns[colname].MaxLength = maxLen;
						}
						else if (stype == "Decimal")
						{
							// Decimal columns keep precision and scale in ExtendedProperties;
							// scale comes from the decimal attribute as a number or as a key into
							// ETL.Global.drDecimal, else 0.
							dt.Columns[colname].ExtendedProperties["Precision"] = maxLen;
							int ndec;
							var dttag = tag.Attribute("decimal");
							if (dttag != null && !string.IsNullOrEmpty(dttag.Value))
							{
								if (OForm.Funcs.IsNumeric(dttag.Value))
									ndec = Convert.ToInt32(dttag.Value);
								else
									ndec = Convert.ToInt32(ETL.Global.drDecimal[dttag.Value]);
							}
							else
								ndec = 0;
							dt.Columns[colname].ExtendedProperties["Scale"] = ndec;
						}
					}
					catch (Exception e)
					{
						// A failure here is only shown; the column stays in the table without
						// these limits.
						MessageBox.Show(e.Message);
					}
					if (tag.Attribute("defvalue") != null)
					{
						dt.Columns[colname].DefaultValue = tag.Attribute("defvalue").Value;
					}
					dt.Columns[colname].AllowDBNull = true;
					// A non-empty expression attribute makes the column a computed DataColumn.
					if (tag.Attribute("expression") != null && tag.Attribute("expression").Value != "")
					{
						dt.Columns[colname].Expression = tag.Attribute("expression").Value;
					}
				}
			}
			return dt;
		}
	}
}
