/*
 * Reads and writes per-column settings that a DataGridView keeps as an XML element stored as text
 * in each column's HeaderCell.Tag, and turns cell contents into typed values using those settings.
 * Every method parses the Tag text again, so the Tag must hold a well-formed XML element before
 * any of them is called; SetAttribute is the only method that writes it back. The three cell-value
 * methods follow one sequence: pick the type from dbtype or kbtype, handle Boolean columns, apply
 * the default for blank cells, handle dates and times, then optionally pass the text through
 * KeyBoard.ClearValue before Convert.ChangeType. They differ in what they return for blanks and
 * failures, and in which cell value they read.
 */
using ETL;

using FragsComps;

using System;
using System.Linq;
using System.Xml.Linq;
using System.Windows.Forms;

namespace OGrid
{
    public static class XECol
    {
        /// <summary>
        /// Returns the aliasins attribute when it is present and non-empty; when it is missing or
        /// blank, the column Name is returned instead.
        /// </summary>
        public static string AliasIns(this DataGridViewColumn obj)
        {
            XElement xel = new XElement(XElement.Parse(obj.HeaderCell.Tag.ToString()));
            if (xel.Attribute("aliasins") != null && xel.Attribute("aliasins").Value != "")
                return xel.Attribute("aliasins").Value;
            return obj.Name;
        }
        /// <summary>
        /// A missing attribute reads as an empty string, so callers cannot tell a missing attribute
        /// from one set to "".
        /// </summary>
        public static string Attribute(this DataGridViewColumn obj, string atrib)
        {
            XElement xel = new XElement(XElement.Parse(obj.HeaderCell.Tag.ToString()));
            if (xel.Attribute(atrib) == null)
                return "";
            return xel.Attribute(atrib).Value;
        }
        /// <summary>
        /// Conversion errors are not caught here. A blank cell with no defvalue returns null;
        /// DBCellValue is the variant that yields DBNull instead.
        /// </summary>
        public static object CellValue(this DataGridViewCell obj)
        {
            XElement xel = new XElement(XElement.Parse(obj.OwningColumn.HeaderCell.Tag.ToString()));
            // dbtype wins over kbtype, and the chosen name gets a "System." prefix, so
            // dbtype="Int32" gives System.Int32. kbtype is read unconditionally below, so it must
            // be present.
            string cstype = xel.Attribute("dbtype") == null ? "System." + xel.Attribute("kbtype").Value : "System." + xel.Attribute("dbtype").Value;
            Type xt;

            xt = Type.GetType(cstype);
            // A Boolean kbtype whose storage type is not Boolean is stored as a number: with
            // dbtype="Int32", a checked cell converts to 1 and an unchecked one to 0.
            if (xel.Attribute("kbtype").Value == "Boolean")
            {
                if (cstype == "System.Boolean")
                    return Convert.ToBoolean(obj.Value);
                else
                    return Convert.ToInt32(obj.Value);
            }
            else
            {
                // The blank test uses the displayed text, not the raw Value. A cell that shows
                // nothing takes defvalue, converted to the column type.
                if (obj.FormattedValue.ToString() == "")
                {
                    if (xel.Attribute("defvalue") != null)
                        return Convert.ChangeType(xel.Attribute("defvalue").Value, xt);
                    else
                        return null;
                }
                // This is a substring test against a fixed list, so both "System.Date" and
                // "System.DateTime" match. The date is parsed from the displayed text using the
                // current culture.
                if ("System.Date,System.DateTime".Contains(cstype))
                    return Convert.ToDateTime(obj.FormattedValue.ToString());
                else
                    if ("System.Time".Contains(cstype))
                        return obj.Value;
                    else
                        if (xel.Attribute("format") != null)
                            return Convert.ChangeType(KeyBoard.ClearValue(obj.Value.ToString(), xel.Attribute("unformat").Value), xt);
                        else
                            return Convert.ChangeType(obj.Value.ToString(), xt);
            }
        }
        /// <summary>
        /// Follows the same steps as CellValue, but a blank cell with no defvalue becomes
        /// DBNull.Value. Any exception shows the column XML and the error in a message box and also
        /// returns DBNull.
        /// </summary>
        public static object DBCellValue(this DataGridViewCell obj)
        {
            XElement xel = new XElement(XElement.Parse(obj.OwningColumn.HeaderCell.Tag.ToString()));
            string cstype = xel.Attribute("dbtype") == null ? "System." + xel.Attribute("kbtype").Value : "System." + xel.Attribute("dbtype").Value;
            string cvalue;
            Type xt;

            try
            {
                xt = Type.GetType(cstype);
                if (xel.Attribute("kbtype").Value == "Boolean")
                {
                    if (cstype == "System.Boolean")
                        return Convert.ToBoolean(obj.Value);
                    else
                        return Convert.ToInt32(obj.Value);
                }
                else
                {
                    if (obj.FormattedValue.ToString() == "")
                    {
                        if (xel.Attribute("defvalue") != null)
                            return Convert.ChangeType(xel.Attribute("defvalue").Value, xt);
                        else
                            return DBNull.Value;
                    }

                    if ("System.Date,System.DateTime".Contains(cstype))
                        return Convert.ToDateTime((obj).FormattedValue.ToString());
                    else
                        if ("System.Time".Contains(cstype))
                            return obj.Value;
                        else
                            if (xel.Attribute("format") != null)
                            {
                                cvalue = KeyBoard.ClearValue(obj.Value.ToString(), xel.Attribute("unformat").Value);
                                return Convert.ChangeType(cvalue, xt);
                            }
                            else
                                return Convert.ChangeType(obj.Value.ToString(), xt);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(xel.ToString() + "\r" + ex.Message);
                return DBNull.Value;
            }
        }
        /// <summary>
        /// Reads EditedFormattedValue for the time, formatted and plain cases, so it sees the
        /// editor text before the edit is committed. On failure the message box shows only the
        /// column XML.
        /// </summary>
        public static object DBCellEditValue(this DataGridViewCell obj)
        {
            // Usar no Edit
            XElement xel = new XElement(XElement.Parse(obj.OwningColumn.HeaderCell.Tag.ToString()));
            string cstype = xel.Attribute("dbtype") == null ? "System." + xel.Attribute("kbtype").Value : "System." + xel.Attribute("dbtype").Value;
            string cvalue;
            Type xt;

            try
            {
                xt = Type.GetType(cstype);
                if (xel.Attribute("kbtype").Value == "Boolean")
                {
                    if (cstype == "System.Boolean")
                        return Convert.ToBoolean(obj.Value);
                    else
                        return Convert.ToInt32(obj.Value);
                }
                else
                {
                    if (obj.FormattedValue.ToString() == "")
                    {
                        if (xel.Attribute("defvalue") != null)
                            return Convert.ChangeType(xel.Attribute("defvalue").Value, xt);
                        else
                            return DBNull.Value;
                    }

                    if ("System.Date,System.DateTime".Contains(cstype))
                        return Convert.ToDateTime((obj).FormattedValue.ToString());
                    else
                        if ("System.Time".Contains(cstype))
                            return obj.EditedFormattedValue;
                        else
                            if (xel.Attribute("format") != null)
                            {
                                cvalue = KeyBoard.ClearValue(obj.EditedFormattedValue.ToString(), xel.Attribute("unformat").Value);
                                return Convert.ChangeType(cvalue, xt);
                            }
                            else
                                return Convert.ChangeType(obj.EditedFormattedValue.ToString(), xt);
                }
            }
            catch (Exception)
            {
                MessageBox.Show(xel.ToString());
                return DBNull.Value;
            }
        }
        /// <summary>
        /// A missing or empty decimal attribute gives 0, and a number such as "2" gives 2. Any
        /// other text is used as a column name in Global.drDecimal, which must then be set and
        /// contain that column.
        /// </summary>
        public static int Decimal(this DataGridViewColumn obj)
        {
            XElement xel = new XElement(XElement.Parse(obj.HeaderCell.Tag.ToString()));
            int retorno;
            XAttribute xat = xel.Attribute("decimal");

            if (xat == null || String.IsNullOrEmpty(xat.Value))
                retorno = 0;
            else
                if (OForm.Funcs.IsNumeric(xat.Value))
                    retorno = Convert.ToInt32(xat.Value);
                else
                    retorno = Convert.ToInt32(Global.drDecimal[xat.Value]);
            return retorno;
        }
        /// <summary>
        /// If the value is null, XElement.SetAttributeValue removes the attribute. If parsing
        /// fails, the exception is swallowed and the Tag keeps its old text.
        /// </summary>
        public static void SetAttribute(this DataGridViewColumn obj, string atrib, string value)
        {
            try
            {
                XElement xel = new XElement(XElement.Parse(obj.HeaderCell.Tag.ToString()));
                xel.SetAttributeValue(atrib, value);
                obj.HeaderCell.Tag = xel.ToString();
            }
            catch (Exception)
            { }
        }
    }
}
