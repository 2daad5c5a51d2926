/*
 * Connects a WinForms application to SQL Server through the shared Global.SQLConnect connection
 * and turns form controls into SQL parameters. Named queries are read from the FormQuery table and
 * cached in Global.dtquery; CheckConnect probes the connection before that lookup and can
 * reconnect through SQLConn. CtrlsParameters and HandlesParameters fill a caller-owned
 * List<SqlParameter> from each control's XML Tag, and that same list then goes to DTReturn,
 * DeleteRow or the counter builders. Each executing method clears its command's parameters
 * afterwards, so the same parameter objects can be attached to the next command. When a read
 * fails, ClipDeclare copies a T-SQL Declare line to the clipboard.
 */
using System;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Xml.Linq;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using Galdenix;
using Label = System.Windows.Forms.Label;
using System.Text.RegularExpressions;
using FragsComps;
using ETL;

namespace DBSQL
{
    /// <summary>
    /// Static helpers with no instance state; every query method runs on Global.SQLConnect, so that
    /// connection must be open before they are called.
    /// </summary>
    public class Funcs
    {
        /// <summary>
        /// Opens a new connection from the string con and stores it in Global.SQLConnect. It
        /// returns true when the state is Open. If the connection is not open, it disposes it and
        /// asks the user whether to try again. It returns false when the user answers No or when
        /// any exception is thrown.
        /// </summary>
        public static bool SQLConn(string con)
        {
            try
            {
                do
                {
                    // Each attempt replaces the shared connection, so every other method in this
                    // class uses the newest connection object from then on.
                    Global.SQLConnect = new SqlConnection(con);
                    Global.SQLConnect.Open();
                    ConnectionState state = Global.SQLConnect.State;
                    if (state == ConnectionState.Open)
                    {
                        return true;
                    }
                    else Global.SQLConnect.Dispose();
                } while (MessageBox.Show("Não foi possível se conectar ao Banco de Dados." + Environment.NewLine + "Tentar novamente?", "Conexão", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.No);
                // Reached only when the user answers No to the retry prompt.
                return false;
            }
            catch
            {
                // An exception thrown by Open lands here without a retry prompt. Callers such as
                // CheckConnect run their own prompt loop around this method.
                Global.SQLConnect.Close();
                Global.SQLConnect.Dispose();
                return false;
            }
        }

        /// <summary>
        /// Returns true when the lower-cased query contains any of the listed keywords followed by
        /// a space. For example, "SELECT * FROM T; DELETE FROM X" is true because it contains
        /// "delete ". A word glued to a newline or tab, such as "delete\n", does not match.
        /// </summary>
        public static bool CheckNotSelect(string Query)
        {
            bool found = false;
            string[] commands = { "insert ", "update ", "delete ", "drop " };
            foreach (string command in commands)
            {
                if (Query.ToLower().Contains(command))
                {
                    found = true;
                    break;
                }
            }
            return found;
        }

        /// <summary>
        /// Binds the three lookup keys. A null argument is sent as an empty string, so a null key
        /// and an empty key find the same rows.
        /// </summary>
        private static void AddQueryParameters(SqlCommand cmd, string Chamador, string Query, string Number)
        {
            cmd.Parameters.AddWithValue("@Chamador", Chamador ?? "");
            cmd.Parameters.AddWithValue("@Consulta", Query ?? "");
            cmd.Parameters.AddWithValue("@Numero", Number ?? "");
        }

        /// <summary>
        /// Looks up the stored query for (Chamador, Consulta, Numero) and returns {Query,
        /// Componentes, JSONParam}. Rows are cached in Global.dtquery under a three-column primary
        /// key, so a repeated lookup does not go back to the server. It returns three empty strings
        /// when there is no connection, when no row matches, or when the stored query contains a
        /// write keyword according to CheckNotSelect.
        /// </summary>
        public static string[] GetQuery(string Chamador, string Query, string Number)
        {
            string vSelectQuery;
            if (CheckConnect())
            {
                // Chamador is selected as a parameter literal rather than read from the table. The
                // same stored query is therefore cached once for each caller value, and it becomes
                // part of the row key.
                vSelectQuery = "Select @Chamador Chamador,Consulta,Numero,Query,Componentes,IsNull(JSONParam,'') JSONParam From FormQuery Where Consulta=@Consulta And Numero=@Numero";

                // A table with no columns means nothing has been cached yet. This first fill
                // builds the schema, so the primary key can be set only after it.
                if (Global.dtquery.Columns.Count == 0)
                {
                    using (var adapter = new SqlDataAdapter(vSelectQuery, Global.SQLConnect))
                    {
                        AddQueryParameters(adapter.SelectCommand, Chamador, Query, Number);
                        adapter.Fill(Global.dtquery);
                        // Limits the Chamador column to 25 characters.
                        Global.dtquery.Columns[0].MaxLength = 25;
                        Global.dtquery.PrimaryKey = new DataColumn[] { Global.dtquery.Columns["Chamador"], Global.dtquery.Columns["Consulta"], Global.dtquery.Columns["Numero"] };
                        if (Global.dtquery.Rows.Count > 0)
                        {
                            // Right after the first fill, the table holds only this lookup's rows,
                            // so Rows[0] is the matching row.
                            if (CheckNotSelect((string)Global.dtquery.Rows[0]["Query"]))
                            {
                                return new string[] { "", "", "" };
                            }
                            else
                            {
                                return new string[] { (string)Global.dtquery.Rows[0]["Query"], (string)Global.dtquery.Rows[0]["Componentes"], (string)Global.dtquery.Rows[0]["JSONParam"] };
                            }
                        }
                        else
                        {
                            return new string[] { "", "", "" };
                        }
                    }
                }
                else
                {
                    // Searches by (Chamador, Consulta, Numero) in the order of the primary key set
                    // above; a different order would not match.
                    DataRow vfind = Global.dtquery.Rows.Find(new[] { Chamador, Query, Number });
                    if (vfind == null)
                    {
                        using (var adapter = new SqlDataAdapter(vSelectQuery, Global.SQLConnect))
                        {
                            AddQueryParameters(adapter.SelectCommand, Chamador, Query, Number);
                            // Fills into the existing table, so the new rows are added to the
                            // cache alongside earlier lookups and are found by key below.
                            adapter.Fill(Global.dtquery);
                            if (Global.dtquery.Rows.Count > 0)
                            {
                                vfind = Global.dtquery.Rows.Find(new[] { Chamador, Query, Number });
                                // The table may already hold other lookups, so the row is found by
                                // key again. A null result means the server returned no row for
                                // these keys.
                                if (vfind == null || CheckNotSelect((string)vfind["Query"]))
                                {
                                    return new[] { "", "", "" };
                                }
                                else
                                {
                                    return new[] { (string)vfind["Query"], (string)vfind["Componentes"], (string)vfind["JSONParam"] };
                                }
                            }
                        }
                    }
                    else
                    {
                        if (CheckNotSelect((string)vfind["Query"]))
                        {
                            return new[] { "", "", "" };
                        }
                        else
                        {
                            return new[] { (string)vfind["Query"], (string)vfind["Componentes"], (string)vfind["JSONParam"] };
                        }
                    }
                }
                // Reached when the refill left the table empty, so no row exists for these keys.
                return new[] { "", "", "" };
            }
            else
            {
                return new[] { "", "", "" };
            }
        }

        /// <summary>
        /// Writes one parameter per control into Pars, named "@" plus the control name. Each
        /// control's Tag must hold XML with kbtype (or dbtype) and nullvalue attributes. The value
        /// comes from the control's text, with its format characters removed and its type
        /// converted. Empty text becomes DBNull, a default value or an empty string, depending on
        /// the attributes. UseAlias is accepted but not read.
        /// </summary>
        public static void CtrlsParameters(IEnumerable<Control> Ctrls, List<SqlParameter> Pars, bool UseAlias = false)
        {
            foreach (Control Campo in Ctrls)
            {
                object CampoText = new object();
                string vtypekb = "String";
                bool visnull = false;
                string vformat = "";
                string vunformat = "";
                // Tag.ToString() must be well-formed XML; otherwise XElement.Parse throws and the
                // rest of the controls are skipped.
                XElement XETagCampo = new XElement(XElement.Parse(Campo.Tag.ToString()));

                string Field = "@" + Campo.Name;
                // An existing parameter with the same name is updated in place instead of
                // duplicated. This lets one list be filled from several control sets, or refilled.
                SqlParameter p = Pars.FirstOrDefault(p1 => p1.ParameterName == Field);
                if(p == null)
                {
                    p = new SqlParameter(Field, DBNull.Value);
                    Pars.Add(p);
                }
                if (Campo.GetType() == typeof(TextBox) | Campo.GetType() == typeof(DataGridViewTextBoxEditingControl))
                {
                    TextBox vCampo = (TextBox)Campo;
                    CampoText = OForm.XETag.Text(vCampo);
                    // The format attribute is required only when the text is non-empty. When it is
                    // present, unformat must also exist. KeyBoard.ClearValue strips the mask
                    // before conversion.
                    if (XETagCampo.Attribute("format") != null & CampoText.ToString() != "")
                    {
                        vformat = XETagCampo.Attribute("format").Value;
                        vunformat = XETagCampo.Attribute("unformat").Value;
                        CampoText = KeyBoard.ClearValue(CampoText.ToString(), vunformat);
                    }
                    // dbtype overrides kbtype; either is prefixed with "System.", giving for
                    // example "System.Int32" or the pseudo-type "System.Date".
                    vtypekb = XETagCampo.Attribute("dbtype") == null ? "System." + XETagCampo.Attribute("kbtype").Value : "System." + XETagCampo.Attribute("dbtype").Value;
                    // nullvalue holds an integer; "1" (or any non-zero) allows null and "0"
                    // forbids it. A non-numeric value throws.
                    visnull = Convert.ToBoolean(Convert.ToInt32(XETagCampo.Attribute("nullvalue").Value));
                }
                else if (Campo.GetType() == typeof(Label))
                {
                    Label vLabel = (Label)Campo;
                    CampoText = OForm.XETag.Text(vLabel);
                    if (XETagCampo.Attribute("format") != null & CampoText.ToString() != "")
                    {
                        vformat = XETagCampo.Attribute("format").Value;
                        vunformat = XETagCampo.Attribute("unformat").Value;
                        CampoText = KeyBoard.ClearValue(CampoText.ToString(), vunformat);
                    }
                    vtypekb = XETagCampo.Attribute("dbtype") == null ? "System." + XETagCampo.Attribute("kbtype").Value : "System." + XETagCampo.Attribute("dbtype").Value;
                    visnull = Convert.ToBoolean(Convert.ToInt32(XETagCampo.Attribute("nullvalue").Value));
                }
                else if (Campo.GetType() == typeof(Check))
                {
                    // A checkbox always sends its bool and skips the text conversion and null
                    // handling below.
                    Check vCheck = (Check)Campo;
                    CampoText = vCheck.Checked;
                    p.Value = CampoText;
                    continue;
                }

                // For a control of any other type, CampoText is still the placeholder object. Its
                // ToString is "System.Object", and vtypekb stays "String". In the default case
                // Type.GetType("String") returns null, so the parameter keeps its previous value.
                if (CampoText.ToString() != "")
                {
                    switch (vtypekb)
                    {
                        // Date is a pseudo-type with no System type. The text is reformatted by
                        // KeyBoard.FormataDados and then parsed with the current culture.
                        case "System.Date":
                            {
                                string Format = KeyBoard.FormataDados(CampoText.ToString(), vformat, "Date", vunformat);
                                p.Value = Convert.ToDateTime(Format);
                                break;
                            }

                        // Only hours, minutes and seconds survive: "14:30:15.750" becomes a
                        // TimeSpan of 14:30:15, and the fraction is dropped.
                        case "System.Time":
                            {
                                CampoText = KeyBoard.FormataDados(CampoText.ToString(), vformat, "Time", vunformat);
                                DateTime hora = Convert.ToDateTime(CampoText.ToString());
                                p.Value = new TimeSpan(hora.Hour, hora.Minute, hora.Second);
                                break;
                            }

                        case "System.DateTime":
                            {
                                CampoText = KeyBoard.FormataDados(CampoText.ToString(), vformat, "DateTime", vunformat);
                                p.Value = Convert.ToDateTime(CampoText.ToString());
                                break;
                            }

                        case "System.Char":
                            {
                                p.Value = CampoText.ToString();
                                break;
                            }

                        // Number is another pseudo-type, always sent as decimal.
                        // Convert.ChangeType parses with the current culture, so "12,5" gives 12.5
                        // under a comma-decimal culture.
                        case "System.Number":
                            {
                                Type t = Type.GetType("System.Decimal");
                                p.Value = Convert.ChangeType(CampoText, t);
                                break;
                            }

                        // A real type name such as "System.Int32" converts "42" to 42. A name
                        // Type.GetType cannot resolve leaves the value unchanged, and text that
                        // cannot be parsed throws.
                        default:
                            {
                                Type t = Type.GetType(vtypekb);
                                if (t != null)
                                {
                                    p.Value = Convert.ChangeType(CampoText, t);
                                }

                                break;
                            }
                    }
                }
                else
                {
                    // Empty text with nullvalue set sends the defvalue attribute as a string when
                    // it exists, otherwise DBNull.
                    if (visnull)
                    {
                        if(XETagCampo.Attribute("defvalue") == null)
                        {
                            p.Value = DBNull.Value;
                        }
                        else
                        {
                            p.Value = XETagCampo.Attribute("defvalue").Value;
                        }
                    }
                    else
                    {
                        // Empty text with nulls forbidden sends "" for String and Char types;
                        // every other type still sends DBNull.
                        if (vtypekb == "System.String" || vtypekb == "System.Char")
                        {
                            p.Value = CampoText.ToString();
                        }
                        else
                        {
                            p.Value = DBNull.Value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same conversion as CtrlsParameters, but the controls are given as window handles. Each
        /// handle must resolve to a live control with an XML Tag.
        /// </summary>
        public static void HandlesParameters(IEnumerable<IntPtr> Ctrls, List<SqlParameter> Pars)
        {
            foreach (IntPtr aCampo in Ctrls)
            {
                // Control.FromHandle returns null for a handle that belongs to no control, and the
                // Tag access below then throws.
                Control Campo = Control.FromHandle(aCampo);

                object CampoText = new object();
                string vtypekb = "String";
                bool visnull = false;
                string vformat = "";
                string vunformat = "";
                XElement XETagCampo = new XElement(XElement.Parse(Campo.Tag.ToString()));

                string Field = "@" + Campo.Name;
                SqlParameter p = Pars.FirstOrDefault(p1 => p1.ParameterName == Field);
                if (p == null)
                {
                    p = new SqlParameter(Field, DBNull.Value);
                    Pars.Add(p);
                }
                if (Campo.GetType() == typeof(TextBox) | Campo.GetType() == typeof(DataGridViewTextBoxEditingControl))
                {
                    TextBox vCampo = (TextBox)Campo;
                    CampoText = OForm.XETag.Text(vCampo);
                    if (XETagCampo.Attribute("format") != null & CampoText.ToString() != "")
                    {
                        vformat = XETagCampo.Attribute("format").Value;
                        vunformat = XETagCampo.Attribute("unformat").Value;
                        CampoText = KeyBoard.ClearValue(CampoText.ToString(), vunformat);
                    }
                    vtypekb = XETagCampo.Attribute("dbtype") == null ? "System." + XETagCampo.Attribute("kbtype").Value : "System." + XETagCampo.Attribute("dbtype").Value;
                    visnull = Convert.ToBoolean(Convert.ToInt32(XETagCampo.Attribute("nullvalue").Value));
                }
                else if (Campo.GetType() == typeof(Label))
                {
                    Label vLabel = (Label)Campo;
                    CampoText = OForm.XETag.Text(vLabel);
                    if (XETagCampo.Attribute("format") != null & CampoText.ToString() != "")
                    {
                        vformat = XETagCampo.Attribute("format").Value;
                        vunformat = XETagCampo.Attribute("unformat").Value;
                        CampoText = KeyBoard.ClearValue(CampoText.ToString(), vunformat);
                    }
                    vtypekb = XETagCampo.Attribute("dbtype") == null ? "System." + XETagCampo.Attribute("kbtype").Value : "System." + XETagCampo.Attribute("dbtype").Value;
                    visnull = Convert.ToBoolean(Convert.ToInt32(XETagCampo.Attribute("nullvalue").Value));
                }
                else if (Campo.GetType() == typeof(Check))
                {
                    Check vCheck = (Check)Campo;
                    CampoText = vCheck.Checked;
                    p.Value = CampoText;
                    continue;
                }

                if (CampoText.ToString() != "")
                {
                    switch (vtypekb)
                    {
                        case "System.Date":
                            {
                                string Format = KeyBoard.FormataDados(CampoText.ToString(), vformat, "Date", vunformat);
                                p.Value = Convert.ToDateTime(Format);
                                break;
                            }

                        case "System.Time":
                            {
                                CampoText = KeyBoard.FormataDados(CampoText.ToString(), vformat, "Time", vunformat);
                                DateTime hora = Convert.ToDateTime(CampoText.ToString());
                                p.Value = new TimeSpan(hora.Hour, hora.Minute, hora.Second);
                                break;
                            }

                        case "System.DateTime":
                            {
                                CampoText = KeyBoard.FormataDados(CampoText.ToString(), vformat, "DateTime", vunformat);
                                p.Value = Convert.ToDateTime(CampoText.ToString());
                                break;
                            }

                        case "System.Char":
                            {
                                p.Value = CampoText.ToString();
                                break;
                            }

                        case "System.Number":
                            {
                                Type t = Type.GetType("System.Decimal");
                                p.Value = Convert.ChangeType(CampoText, t);
                                break;
                            }

                        default:
                            {
                                Type t = Type.GetType(vtypekb);
                                if (t != null)
                                {
                                    p.Value = Convert.ChangeType(CampoText, t);
                                }

                                break;
                            }
                    }
                }
                else
                {
                    if (visnull)
                    {
                        if (XETagCampo.Attribute("defvalue") == null)
                        {
                            p.Value = DBNull.Value;
                        }
                        else
                        {
                            p.Value = XETagCampo.Attribute("defvalue").Value;
                        }
                    }
                    else
                    {
                        if (vtypekb == "System.String" || vtypekb == "System.Char")
                        {
                            p.Value = CampoText.ToString();
                        }
                        else
                        {
                            p.Value = DBNull.Value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs qry on Global.SQLConnect, optionally inside Trans, with the given parameters, and
        /// returns all rows it reads. On any error it copies a Declare line built from the
        /// parameters to the clipboard, shows the message and returns null. Callers must check for
        /// null.
        /// </summary>
        public static DataTable DTReturn(List<SqlParameter> Pars, string qry, SqlTransaction Trans = null)
        {
            DataTable dataTable = new DataTable();
            using (SqlCommand vCommand = new SqlCommand(qry, Global.SQLConnect, Trans))
            {
                
                // A null or empty list runs the query without parameters.
                if (Pars != null && Pars.Count > 0)
                {
                    vCommand.Parameters.AddRange(Pars.ToArray());
                }

                try
                {
                    using (var reader = vCommand.ExecuteReader())
                    {
                        if (reader != null)
                            dataTable.Load(reader);
                    }
                    // Detaching the parameters lets the same SqlParameter objects be added to
                    // another command; a parameter still owned by this command's collection would
                    // be rejected there.
                    vCommand.Parameters.Clear();
                    
                }
                catch (Exception vex)
                {
                    if (Pars != null)
                    {
                        // Copies the parameter values as a T-SQL Declare line to the clipboard, so
                        // the failing query can be rerun by hand.
                        ClipDeclare(Pars);
                    }
                    dataTable = null;
                    vCommand.Parameters.Clear();
                    vCommand.Dispose();
                    MessageBox.Show(vex.Message, "Erro Leitura de Dados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            return dataTable;
        }

        /// <summary>
        /// Returns true when the shared connection answers a trivial query. Otherwise, the user is
        /// offered repeated attempts to reconnect through SQLConn. It returns false when the stored
        /// connection string is empty or the user declines.
        /// </summary>
        public static bool CheckConnect()
        {
            // The probe goes through the server, so a connection that reports Open but has been
            // dropped is detected. The exception closes it, and the state check below then fails.
            string vSelect = "Select 1 Col";
            string vconn = Global.SQLConnect.ConnectionString;
            DataTable DTConn = new DataTable();
            using (var adapter = new SqlDataAdapter(vSelect, Global.SQLConnect))
            {
                try
                {
                    adapter.Fill(DTConn);
                }
                catch
                {
                    Global.SQLConnect.Close();
                }
            }

            if (Global.SQLConnect.State == ConnectionState.Open)
            {
                return true;
            }

            // With no stored connection string there is nothing to rebuild the connection from, so
            // the user is told to restart.
            if (vconn == "")
            {
                MessageBox.Show("Conexão com o Banco de foi 'perdida', feche o AGE e tente novamente.", "Conexão Erro Crítico", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return false;
            }

            bool retorna = false;
            // An opened connection does not keep its password in ConnectionString by default. The
            // password is therefore appended, taken from OForm.Funcs.DecriptoMessage applied to
            // Global.keyPass.
            vconn = vconn + ";pwd=" + OForm.Funcs.DecriptoMessage(Global.keyPass);
            while (!retorna)
            {
                if (MessageBox.Show("Deseja reconectar ao Banco de Dados?", "Conexão", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                {
                    break;
                }

                // SQLConn shows its own retry prompt when the state is not Open. When it throws,
                // it returns false and this loop asks again.
                retorna = SQLConn(vconn);
            }

            vconn = "";
            return retorna;
        }

        /// <summary>
        /// Builds an empty DataTable whose schema comes from the child elements of the XML named
        /// xeName under Global.PathXML. Each element gives one column: its Name, its type from
        /// dbtype or kbtype, its size, precision and scale, and an optional expression. It returns
        /// null when the XML is missing or any column fails.
        /// </summary>
        public static DataTable SQLCreateTable(string xeName)
        {
            XElement xTags = OForm.Controls.OpenXElement(xeName, Global.PathXML);
            if (xTags == null)
            {
                return null;
            }

            DataTable dv = new DataTable();
            string campotype = "";
            string campo = "";
            try
            {
                foreach (XElement xeCampo in xTags.Elements())
                {
                    // dbtype is used only when present and non-empty; otherwise kbtype is
                    // required.
                    campotype = string.IsNullOrEmpty(xeCampo.Attribute("dbtype")?.Value) ? xeCampo.Attribute("kbtype").Value : xeCampo.Attribute("dbtype").Value;
                    campo = xeCampo.Attribute("Name").Value;
                    Type t = Type.GetType("System." + campotype);
                    dv.Columns.Add(campo, t);
                    bool dbNullValue = xeCampo.Attribute("nullvalue") != null && Convert.ToBoolean(Convert.ToInt32(xeCampo.Attribute("nullvalue").Value));
                    // Every column accepts DBNull, whatever the nullvalue attribute says.
                    dv.Columns[campo].AllowDBNull = true;
                    dv.Columns[campo].ReadOnly = false;
                    if (campotype == "String")
                    {
                        
                        // The size attribute is matched ignoring case, so MaxLength and maxlength
                        // both work. A String column without it throws and ends the whole table
                        // build.
                        XAttribute sz = xeCampo.Attributes().FirstOrDefault(at => at.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
                        dv.Columns[campo].MaxLength = Convert.ToInt32(sz.Value);
                    }
                    else if (campotype == "Decimal")
                    {
                        XAttribute szp = xeCampo.Attributes().FirstOrDefault(at => at.Name.LocalName.Equals("MaxLength", StringComparison.OrdinalIgnoreCase));
                        dv.Columns[campo].ExtendedProperties["Precision"] = Convert.ToInt32(szp.Value);
                        int szs;
                        // decimal="2" gives scale 2; a non-numeric value such as decimal="Preco"
                        // is used as a key into Global.drDecimal; a missing or empty attribute
                        // gives 0. Precision and scale are stored only as extended properties and
                        // do not constrain values.
                        var atSca = xeCampo.Attribute("decimal");
                        if (atSca != null && !string.IsNullOrEmpty(atSca.Value))
                        {
                            if(OForm.Funcs.IsNumeric(atSca.Value))
                            {
                                szs = Convert.ToInt32(atSca.Value);
                            }
                            else
                            {
                                szs = Convert.ToInt32(Global.drDecimal[atSca.Value]);
                            }
                            
                        }
                        else
                        {
                            szs = 0;
                        }
                        dv.Columns[campo].ExtendedProperties["Scale"] = szs;
                    }

                    // A non-empty Expression turns the column into a computed column.
                    if (xeCampo.Attribute("Expression") != null && xeCampo.Attribute("Expression").Value != "")
                    {
                        dv.Columns[campo].Expression = xeCampo.Attribute("Expression").Value;
                    }
                }
            }
            catch (Exception ex)
            {
                // Reports the column being built when the failure happened, using the last values
                // assigned before the exception.
                MessageBox.Show("Column " + campo + " Type " + campotype, ex.Message);
                return null;
            }

            return dv;
        }

        /// <summary>
        /// Builds an empty DataTable with one column for each control, named after the control and
        /// typed from the kbtype attribute of its Tag. Sizes come from the TextBox when the Tag's
        /// type attribute is "textbox".
        /// </summary>
        public static DataTable ControlsCreateTable(IEnumerable<Control> Ctrls)
        {
            DataTable ctDT = new DataTable();
            foreach (Control Campo in Ctrls)
            {
                XElement XETagCampo = new XElement(XElement.Parse(Campo.Tag.ToString()));
                Type t = Type.GetType("System." + XETagCampo.Attribute("kbtype").Value);
                string Field = Campo.Name;

                ctDT.Columns.Add(Field, t);
                ctDT.Columns[Field].AllowDBNull = true;
                ctDT.Columns[Field].ReadOnly = false;
                // The cast assumes that a Tag type of "textbox" really means a TextBox; any other
                // control type throws here.
                if (XETagCampo.Attribute("type").Value == "textbox")
                {
                    int sz = ((TextBox)Campo).MaxLength;
                    if (XETagCampo.Attribute("kbtype").Value == "String")
                    {
                        // A MaxLength of 0 would make every value too long, so String columns fall
                        // back to 120 characters.
                        if (sz ==  0)
                        {
                            sz = 120;
                        }
                        ctDT.Columns[Field].MaxLength = sz;
                    }
                    else if (XETagCampo.Attribute("kbtype").Value == "Decimal")
                    {
                        ctDT.Columns[Field].ExtendedProperties["Precision"] = sz;
                        ctDT.Columns[Field].ExtendedProperties["Scale"] = Convert.ToInt32(XETagCampo.Attribute("decimal").Value);
                            
                    }
                }
                else
                {
                    if(XETagCampo.Attribute("kbtype").Value == "Decimal")
                    {
                        // Non-textbox decimals get a fixed precision of 21; the Tag must still
                        // carry a decimal attribute for the scale.
                        int sz = 21;
                        ctDT.Columns[Field].ExtendedProperties["Precision"] = sz;
                        ctDT.Columns[Field].ExtendedProperties["Scale"] = Convert.ToInt32(XETagCampo.Attribute("decimal").Value);
                    }
                }
                
            }

            return ctDT;
        }

        /// <summary>
        /// Runs each query in StrGet as a pre-delete check, then runs StrDel in a transaction.
        /// Item1 is a blocking message or a failure text, and Item2 is the exception message. ("",
        /// "") means the checks passed and, when StrDel is non-empty, at least one row was deleted.
        /// </summary>
        public static (string,string) DeleteRow(ArrayList StrGet, string StrDel, List<SqlParameter> Pars)
        {
            (string, string) retorno = ("", "");
            foreach (object aStrGet in StrGet)
            {
                try
                {
                    using (SqlCommand checkCommand = new SqlCommand(aStrGet.ToString(), Global.SQLConnect))
                    {
                        if (Pars.Count > 0)
                        {
                            checkCommand.Parameters.AddRange(Pars.ToArray());
                        }

                        // The first column of the first row is the blocking message. No rows gives
                        // null, and a DBNull value converts to "", so neither of these blocks the
                        // delete.
                        object blocker = checkCommand.ExecuteScalar();
                        if (blocker != null)
                        {
                            retorno.Item1 = blocker.ToString();
                        }

                        checkCommand.Parameters.Clear();
                    }

                    // Stops at the first check that returned text, so later checks and the delete
                    // are not run.
                    if (retorno.Item1 != "")
                    {
                        return retorno;
                    }
                }
                catch (Exception ex)
                {
                    retorno.Item1 = "Não foi possível excluir.";
                    retorno.Item2 = ex.Message;
                    return retorno;
                }
            }

            if (StrDel != "")
            {
                // The delete is committed only when it affected rows. An exception leaves the
                // transaction uncommitted, and disposing it then rolls it back.
                using (SqlTransaction transaction = Global.SQLConnect.BeginTransaction())
                {
                    using (SqlCommand deleteCommand = new SqlCommand(StrDel, Global.SQLConnect, transaction))
                    {
                        try
                        {
                            if (Pars.Count > 0)
                            {
                                deleteCommand.Parameters.AddRange(Pars.ToArray());
                            }

                            // Zero rows deleted is treated as failure and rolled back, even though
                            // nothing changed.
                            int deleted = deleteCommand.ExecuteNonQuery();
                            if (deleted > 0)
                            {
                                transaction.Commit();
                            }
                            else
                            {
                                transaction.Rollback();
                                retorno.Item1 = "Não foi possível excluir.";
                            }
                        }
                        catch(Exception ex)
                        {
                            retorno.Item1 = "Não foi possível excluir.";
                            retorno.Item2 = ex.Message;
                        }
                        finally
                        {
                            deleteCommand.Parameters.Clear();
                        }
                    }
                }
            }
            return retorno;
        }

        /// <summary>
        /// Reads the Personalizacao values for the PersonalNr keys in Args from the Personal table.
        /// It returns a single row with one column per key, or null on any error.
        /// </summary>
        public static DataRow NPersonal(string[] Args)
        {
            string vSelect;
            vSelect = "Select Linha,";
            string vnrp1 = "";
            foreach (string num in Args)
            {
                // Doubling "]" keeps each key inside its bracketed identifier, so "a]b" becomes
                // [a]]b].
                string vnum = num.Replace("]", "]]");
                vnrp1 = vnrp1 + "[" + vnum + "],";
                vSelect = vSelect + "Max([" + vnum + "]) [" + vnum + "],";
            }
            vnrp1 = vnrp1.TrimEnd(',');
            // For Args {"10","12"} the query is Select Linha,Max([10]) [10],Max([12]) [12] From(
            // Select 1 Linha,[10],[12] From Personal PIVOT(Max(Personalizacao) For PersonalNr
            // In([10],[12])) As P) X Group By Linha. The constant Linha collapses the pivot to one
            // row. An empty Args produces SQL the server rejects, so the method returns null.
            vSelect = vSelect.TrimEnd(',') + " From(" + Environment.NewLine + " Select 1 Linha," + vnrp1 + Environment.NewLine;
            vSelect = vSelect + " From Personal PIVOT(Max(Personalizacao) For PersonalNr  In(" + vnrp1 + ")) As P) X Group By Linha";
            DataTable DTperson = new DataTable();

            using (SqlCommand VCMD = new SqlCommand(vSelect, Global.SQLConnect))
            {
                try
                {
                    DTperson.Load(VCMD.ExecuteReader());
                    // An empty result makes Rows[0] throw, which is also turned into null.
                    return DTperson.Rows[0];
                }
                catch(Exception)
                {
                    return null;
                }
            }
        }

        public static string BulkQueryContadores(string docContar, string[] WFilds, object[] WValue, List<SqlParameter> CTPars)
        {
            string vSql = "SET NOCOUNT ON" + Environment.NewLine;
            // docContar is inserted as text, so it must be a variable name, such as @Numero,
            // declared in the batch where this SQL runs.
            vSql = vSql + " SELECT " + docContar + "=Contador,@DocSerie=Serie From Contadores (updlock)";
            vSql = vSql + " Where PVendaNr=@Empresa And Serie=@DocSerie And Doc=@Doc" + Environment.NewLine;
            vSql = vSql + " UPDate Contadores Set Contador=" + docContar + "+@Contar";
            vSql = vSql + " Where PVendaNr=@Empresa And Serie=@DocSerie And Doc=@Doc" + Environment.NewLine;

            int i = 0;
            // Pairs names and values by index. WValue must have at least as many items as WFilds,
            // or the lookup throws IndexOutOfRangeException.
            foreach (string item in WFilds)
            {
                CTPars.Add(new SqlParameter(item, WValue[i]));
                i++;
            }

            return vSql;
        }

        public static string CreateParamContadores(string[] WFilds, object[] WValue, List<SqlParameter> CTPars)
        {
            string vSql = "SET NOCOUNT ON" + Environment.NewLine;
            // If Contador is 41 and @Contar is 1, the table is set to 42, while @Contador and the
            // final SELECT both give 41, the value before the increment. UPDLOCK makes a second
            // reader of the row wait while the lock is held.
            vSql = vSql + " SELECT @Contador=Contador,@Serie=Serie From Contadores (updlock)";
            vSql = vSql + " Where PVendaNr=@PVendaNr And Serie=@Serie And Doc=@Doc" + Environment.NewLine;
            vSql = vSql + " UPDate Contadores Set Contador=@Contador+@Contar";
            vSql = vSql + " Where PVendaNr=@PVendaNr And Serie=@Serie And Doc=@Doc" + Environment.NewLine;
            vSql = vSql + " Select @Contador as Contador";

            int i = 0;
            foreach (string item in WFilds)
            {
                CTPars.Add(new SqlParameter(item, WValue[i]));
                i++;
            }

            // WFilds must include "@Contador"; otherwise FirstOrDefault returns null and setting
            // Direction throws.
            SqlParameter Contado = CTPars.Where(par => par.ParameterName == "@Contador").FirstOrDefault();
            Contado.Direction = ParameterDirection.Output;
            return vSql;
        }

        public static string CreateParamContaPrefixo(string[] WFilds, object[] WValue, List<SqlParameter> CTPars)
        {
            string vSql = "SET NOCOUNT ON" + Environment.NewLine;
            vSql = vSql + "SELECT @Contador=Contador From Prefixo (updlock) Where PrefixoNr=@PrefixoNr" + Environment.NewLine;
            vSql = vSql + " UPDate Prefixo Set Contador=@Contador+@Contar Where PrefixoNr=@PrefixoNr" + Environment.NewLine;
            vSql = vSql + " Select @Contador as Contador";

            int i = 0;
            foreach (string item in WFilds)
            {
                CTPars.Add(new SqlParameter(item, WValue[i]));
                i++;
            }

            SqlParameter Contado = CTPars.Where(par => par.ParameterName == "@Contador").FirstOrDefault();
            Contado.Direction = ParameterDirection.Output;
            return vSql;
        }

        /// <summary>
        /// Builds a single T-SQL "Declare ..." statement from the parameters' names, types and
        /// values, and puts it on the clipboard.
        /// </summary>
        public static void ClipDeclare(List<SqlParameter> Pars)
        {
            string retorno = "Declare ";
            
            foreach (SqlParameter Pa in Pars)
            {
                bool vdbnull = true;
                if (Pa.SqlDbType == SqlDbType.VarChar || Pa.SqlDbType == SqlDbType.NVarChar)
                {
                    if (Pa.Value != null)
                    {
                        // @Nome with value "Ana" becomes @Nome As VarChar(4)='Ana'. DBNull is not
                        // null here, so its empty text gives VarChar(1)=''.
                        retorno = retorno + Pa.ParameterName + " As VarChar(" + (Pa.Value.ToString().Length + 1).ToString() + ")='" + Pa.Value.ToString() + "'" + ",";
                    }
                    else
                    {
                        retorno = retorno + Pa.ParameterName + " As VarChar(1)=Null" + ",";
                    }
                }
                else if (Pa.SqlDbType == SqlDbType.Bit)
                {
                    // Bit values are written as 0 or 1; Convert.ToInt32 throws for a DBNull value.
                    retorno = retorno + Pa.ParameterName + " As " + Pa.SqlDbType.ToString() + "=" + Convert.ToInt32(Pa.Value).ToString() + ",";
                }
                else if(Pa.Value != null)
                {
                    // Commas are replaced by dots, so a decimal printed as 12,5 under a
                    // comma-decimal culture is written as 12.5.
                    if (Pa.Value.ToString().Contains(","))
                    {
                        retorno = retorno + Pa.ParameterName + " As " + Pa.SqlDbType.ToString() + "=" + Pa.Value.ToString().Replace(",", ".") + ",";
                    }
                    else
                    {
                        retorno = retorno + Pa.ParameterName + " As " + Pa.SqlDbType.ToString() + "=" + Pa.Value?.ToString() + ",";
                    }
                }
                else
                {
                    retorno = retorno + Pa.ParameterName + " As " + Pa.SqlDbType.ToString() + "=Null,";
                }
            }
            retorno = retorno.TrimEnd(',');
            // The clipboard must be used from an STA thread, such as the WinForms UI thread.
            Clipboard.Clear();
            Clipboard.SetText(retorno);
        }

        

        public static string DoisPontosToParameters(string texto)
        {
            // The lazy match stops at the next colon, so "a=:x: and b=:y:" yields the two matches
            // :x: and :y:.
            string regexStr = ":(.*?):";
            Regex regex = new Regex(regexStr);
            MatchCollection match = regex.Matches(texto);
            for (int i = 0; i < match.Count; i++)
            {
                // Replace changes every occurrence of the matched text, so a placeholder used
                // twice is converted by its first match.
                texto = texto.Replace(match[i].Value, "@" + match[i].Groups[1].Value);
            }
            // For example, ":Nome_%:" first becomes "@Nome_%" and then "@Nome". Any "_%" elsewhere
            // in the text is also removed.
            texto = texto.Replace("_%", "");
            return texto;
        }
    }


}
