/*
 * Treats each WinForms control's Tag as a string holding one XML element whose attributes describe
 * a field, such as caption, alias, types, format, default value and bind rules. The search helpers
 * walk a control tree, parse each Tag, and collect the controls whose attribute matches the given
 * arguments. Their results are ordered by the parent's TabIndex and then the control's own
 * TabIndex. XETag reads single attributes and turns a control's text into formatted, unformatted
 * or typed database values. ClearControls and SetAttribute reparse the Tag, change it and store
 * the serialized XML back, so the Tag has to stay a parseable XML string. BindPropBool reads a
 * control's bind attribute and uses SelectCtrls to find the controls on its form whose bool
 * property it sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;

namespace OForm
{
    public static class Controls
    {
        /// <summary>
        /// Limpar controles
        /// </summary>
        /// <param name="Ctrls">Controles</param>
        public static void ClearControls(this IEnumerable<Control> Ctrls)
        {
            // A control whose Tag holds no valid XML makes the parse throw and stops the whole
            // loop, leaving later controls uncleared. Mono's ErrorProvider icon window has no
            // Tag and is no field.
            foreach (Control c in Ctrls)
            {
                if (c.Tag == null) continue;
                // The Tag is cast to String rather than converted, so a Tag of any other type
                // throws InvalidCastException here.
                XElement xi = XElement.Parse((String)c.Tag);
                // The cases are tested in order and a control takes the first type it matches, so
                // only controls that match none of the listed types reach the default branch.
                switch (c)
                {
                    case TextBox tb:
                        tb.Text = "";
                        // The "tag" attribute in the Tag XML is emptied together with the text,
                        // and the changed XML is written back because XElement.Parse produced a
                        // separate object.
                        xi.SetAttributeValue("tag", "");
                        tb.Tag = xi.ToString();
                        break;
                    case Label lb:
                        if (xi.Attribute("fix") != null)
                        {
                            // Labels marked with a fix attribute keep their text; continue moves
                            // straight to the next control.
                            continue;
                        }
                        lb.Text = "";
                        break;
                    case CheckedListBox clb:
                        // Unchecking an item removes it from CheckedIndices, so the loop always
                        // takes index 0 and ends once no item is checked.
                        while (clb.CheckedIndices.Count > 0)
                        {
                            clb.SetItemChecked(clb.CheckedIndices[0], false);
                            clb.SelectionMode = SelectionMode.None;
                            clb.SelectionMode = SelectionMode.One;
                        }
                        // The selection is cleared separately because unchecking items does not
                        // clear it.
                        clb.ClearSelected();
                        break;
                    case CheckBox chk:
                        chk.Checked = false;
                        break;
                    case ComboBox cb:
                        // Only the text is emptied; the item list is kept.
                        c.Text = "";
                        break;
                    // Grids and panels are left as they are, and their child controls are not
                    // visited because this loop covers only the given sequence.
                    case DataGridView dg:
                        break;
                    case Panel pn:
                        break;
                    default:
                        // The custom check control is recognized by its full type name; its first
                        // inner CheckBox is unchecked, and FirstOrDefault yields null when it has
                        // none.
                        string t = c?.GetType().FullName;
                        if (t == "Galdenix.Check")
                        {
                            var chkInterno = c.Controls.OfType<CheckBox>().FirstOrDefault();
                            chkInterno.Checked = false;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Selecionar controles
        /// </summary>
        /// <param name="Ctrls">Controles</param>
        /// <param name="Tag">Procurar neste Tag</param>
        /// <param name="equal">Se for diferente compara contendo</param>
        /// <param name="Arg">Se equal for true procura igual se for falso procura contendo</param>
        public static IEnumerable<Control> SelectCtrls(this IEnumerable<Control> Ctrls, string Tag, bool equal, params string[] Arg)
        {
            // One list is shared by every recursive ChildCtrls call, so all matches from the whole
            // walk end up here.
            List<Control> cs = new List<Control>();
            foreach (var i in Ctrls)
            {
                ChildCtrls(i, cs, Tag, equal, Arg);
            }
            // Each result needs a Parent. For example, a control with parent TabIndex 0 and
            // TabIndex 5 comes before one with parent TabIndex 1 and TabIndex 3. The sort runs
            // when the result is enumerated.
            return cs.AsEnumerable<Control>().OrderBy(X => X.Parent.TabIndex).ThenBy(X => X.TabIndex);
        }
        /// <summary>
        /// Processar os filhos do controle
        /// </summary>
        /// <param name="Ctrl">Controle</param>
        /// <param name="Ctrls">Lista de controles</param>
        /// <param name="Tag">Pesquisar no Tag</param>
        /// <param name="equal">Se for diferente usa Contains</param>
        /// <param name="Arg">Argumentos</param>
        public static void ChildCtrls(Control Ctrl, List<Control> Ctrls, string Tag, bool equal, params string[] Arg)
        {
            // A control that matches is added and its children are not searched.
            if (CompareControl(Ctrl, Tag, equal, Arg))
            {
                Ctrls.Add(Ctrl);
                return;
            }
            // Only controls whose exact type is Panel are descended into; types derived from Panel
            // are not.
            if (Ctrl.HasChildren && Ctrl.GetType() == typeof(Panel))
            {
                foreach (Control c in Ctrl.Controls)
                {
                    // Direct children are tested here and added when they match.
                    if (CompareControl(c, Tag, equal, Arg))
                    {
                        Ctrls.Add(c);
                    }
                    if (c.HasChildren && c.GetType() == typeof(Panel))
                    {
                        // The recursive call first tests the nested panel itself, and when that
                        // panel does not match, it walks the panel's own children.
                        ChildCtrls(c, Ctrls, Tag, equal, Arg);
                    }
                }
            }
        }
        /// <summary>
        /// Comparar se o controle esta na condição
        /// </summary>
        /// <param name="c">Controle</param>
        /// <param name="Tag">Tag</param>
        /// <param name="equal">Se Equal for false usa contendo</param>
        /// <param name="Arg">Argumentos</param>
        static bool CompareControl(Control c, string Tag, bool equal, params string[] Arg)
        {
            bool r = false;
            // Mono's ErrorProvider puts its icon window, a control without a Tag, beside the
            // control; it is no field.
            if (c.Tag == null) return r;
            // The Tag goes through ToString, so any Tag whose text is one XML element works. A
            // control without the requested attribute never matches.
            XElement xe = new XElement(XElement.Parse(c.Tag.ToString()));
            if (xe.Attribute(Tag) != null)
            {
                if (!equal)
                {
                    // In contains mode, a value such as "cli,for" matches the argument "cli". An
                    // empty argument matches every control that has the attribute, because
                    // Contains("") is true.
                    var rs = from i in Arg
                             where xe.Attribute(Tag).Value.Contains(i)
                             select i;
                    if (rs.Any())
                    {
                        r = true;
                    }
                }
                else
                {
                    // In equal mode the whole attribute value must equal one of the arguments.
                    // With no arguments, Any is false and the control never matches.
                    var rs = from i in Arg
                             where xe.Attribute(Tag).Value.Equals(i)
                             select i;
                    if (rs.Any())
                    {
                        r = true;
                    }
                }
            }
            return r;
        }

        /// <summary>
        /// Seleciona controle pelo tipo e propiedade na raiz
        /// </summary>
        /// <param name="root">Controles de referência</param>
        /// <param name="Ctrls">Lista de controles</param>
        /// <param name="Types">tipo de controle</param>
        /// <param name="Props">Propiedade</param>
        /// <param name="Values">Valor</param>
        public static IEnumerable<Control> ControlsProps(IEnumerable<Control> root, List<Control> Ctrls, string[] Types, string[] Props, params object[] Values)
        {
            // The recursive calls share the Ctrls list. A control with a null Tag is skipped
            // together with all of its children.
            foreach (Control control in root)
            {
                if (control.Tag == null)
                {
                    continue;
                }
                // Types are compared against the short type name, such as "TextBox", not the full
                // name with its namespace.
                if (Types.Any(c => c == control.GetType().Name))
                {
                    bool tg = false;
                    int i = 0;
                    foreach (string Prop in Props)
                    {
                        // Props and Values are paired by position. A property that the type lacks,
                        // or one that reads null, makes the call throw.
                        PropertyInfo dp = control.GetType().GetProperty(Prop);
                        object ds = dp.GetValue(control, null);
                        // Object.Equals needs the boxed types to agree, so a property holding the
                        // int 1 does not equal a long 1. With an empty Props array tg stays false
                        // and nothing is added.
                        if (ds.Equals(Values[i]))
                        {
                            tg = true;
                            i += 1;
                        }
                        else
                        {
                            tg = false;
                            break;
                        }
                    }
                    if (tg)
                    {
                        Ctrls.Add(control);
                    }
                    // This is a substring test against one comma-separated string, so type names
                    // such as "ListBox" or "Box" also stop the descent into children. It applies
                    // only to controls whose type was listed.
                    if ("Check,CheckedListBox,Button".Contains(control.GetType().Name))
                    {
                        continue;
                    }
                }
                // Every control that is not skipped has its children searched, whether it matched
                // or not.
                if (control.Controls != null)
                {
                    ControlsProps(control.Controls.OfType<Control>(), Ctrls, Types, Props, Values);
                }
            }
            // Each recursive level builds its own ordered query over the shared list, but only the
            // outermost one is returned. Every collected control needs a Parent for the ordering.
            var r = from u in Ctrls.AsEnumerable<Control>()
                    orderby u.Parent.TabIndex, u.TabIndex
                    select u;
            return r;
        }
        /// <summary>
        /// Abrir dicionario
        /// </summary>
        /// <param name="eName">Nome de Dicionario</param>
        /// <param name="pasta">Pasta que está</param>
        public static XElement OpenXElement(string eName, string pasta)
        {
            // An empty folder means eName is used as the full path with no ".xml" added. Otherwise
            // the parts are joined with no separator, so "dic/" and "clientes" give
            // "dic/clientes.xml".
            string a = (pasta != "") ? pasta + eName + ".xml" : eName;
            try
            {
                return XElement.Load(a);
            }
            catch (Exception ex)
            {
                // Any load failure is shown to the user and the method returns null, so callers
                // must check for null.
                MessageBox.Show("Dicionário não encontrado." + Environment.NewLine + ex.Message, eName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return null;
        }
        /// <summary>
        /// Abrir dicionario
        /// </summary>
        /// <param name="eName">Nome de Dicionario</param>
        /// <param name="pasta">Pasta que está</param>
        public static XElement FileXElement(string eName, string pasta)
        {
            // The folder is concatenated directly with no separator, and the ".mdl" extension is
            // always added.
            string fl = pasta + eName + ".mdl";
            try
            {
                string si = System.IO.File.ReadAllText(fl);
                // The file text is passed through Funcs.DecriptoMessage, and the result must parse
                // as a single XML element.
                return new XElement(XElement.Parse(Funcs.DecriptoMessage(si)));
            }
            catch (Exception ex)
            {
                MessageBox.Show("Dicionário não encontrado." + Environment.NewLine + ex.Message, eName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return null;
        }
        /// <summary>
        /// Binds de propiedades bool dentro dos controle s do tag
        /// </summary>
        public static void BindPropBool(Control sender)
        {
            // Attribute returns "" both when the Tag is null and when there is no bind attribute,
            // and either case ends the method.
            string bnd = sender.Attribute("bind");
            if (bnd == "")
            {
                return;
            }
            // Each entry looks like "Prop.attr:flag,v1,v2:flag,v3". For example,
            // "Enabled.grp:1,a,b:0,c" sets Enabled to true on controls whose grp attribute
            // contains a or b, and then to false on those containing c.
            string[] bds = bnd.Split(';');
            foreach (var bdEntry in bds)
            {
                string[] bd = bdEntry.Split(':');
                // The first segment must contain a dot, or reading index 1 throws
                // IndexOutOfRangeException.
                string propName = bd[0].Split('.')[0];
                string attrName = bd[0].Split('.')[1];
                for (int i = 1; i < bd.Length; i++)
                {
                    string[] cds = bd[i].Split(',');
                    // The flag is read as an integer, so 0 gives false and any other number gives
                    // true. Text that is not an integer throws.
                    bool value = Convert.ToBoolean(Convert.ToInt32(cds[0]));
                    // The search starts from the form's top-level controls in contains mode.
                    // Joining the remaining items and splitting them again yields the same values.
                    var pBns = SelectCtrls(sender.FindForm().Controls.OfType<System.Windows.Forms.Control>(), attrName, false, string.Join(",", cds.Skip(1)).Split(','));
                    // Ordering by TabIndex only fixes the order in which the properties are set.
                    foreach (var pBn in pBns.OrderBy(x => x.TabIndex))
                    {
                        // The property is looked up by name on each target, and its type must
                        // accept a bool.
                        PropertyInfo prop = pBn.GetType().GetProperty(propName);
                        prop.SetValue(pBn, value);
                    }
                }
            }
        }

        /// <summary>
        /// Unlike the Panel-only searches, this walks every control that has children. It returns
        /// the window handles of the controls whose attribute contains any of the patterns.
        /// </summary>
        public static List<IntPtr> HandlesListControls(IEnumerable<Control> controls, string tag, string[] patterns)
        {
            List<IntPtr> matchedHandles = new List<IntPtr>();

            void ProcessControls(IEnumerable<Control> controlsToProcess)
            {
                foreach (var control in controlsToProcess)
                {
                    if (control.Tag != null)
                    {
                        try
                        {
                            // A Tag that fails to parse is logged to the console and skipped, so
                            // the walk goes on to the remaining controls.
                            var controlTag = XElement.Parse(control.Tag.ToString());
                            var tagValue = controlTag.Attribute(tag)?.Value ?? string.Empty;

                            // Verifica se o valor do atributo corresponde a um dos padrões fornecidos
                            if (!string.IsNullOrEmpty(tagValue) && patterns.Any(pattern => tagValue.Contains(pattern)))
                            {
                                // Reading Handle creates the control's window handle if it does
                                // not exist yet.
                                matchedHandles.Add(control.Handle); // Adiciona o ponteiro para o handle do controle à lista
                            }
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine($"Erro ao analisar a tag do controle {control.Name}: {ex.Message}");
                        }
                    }

                    // Processa os controles filhos, se existirem
                    if (control.HasChildren)
                    {
                        // Children are searched even when the parent has no Tag or its Tag failed
                        // to parse.
                        ProcessControls(control.Controls.OfType<Control>());
                    }
                }
            }

            ProcessControls(controls); // Inicia o processamento dos controles
            return matchedHandles;
        }

    }

    /// <summary>
    /// Reads single attributes from the Tag XML and derives text, aliases and typed values from
    /// them; all methods except Attribute and SetAttribute throw when the Tag is null.
    /// </summary>
    public static class XETag
    {
        public static string Attribute(this Control obj, string atrib)
        {
            // Mono's ErrorProvider icon window beside a field has no Tag, so no attributes.
            if (obj.Tag == null) return "";
            XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
            if (xe.Attribute(atrib) != null)
            {
                // A present attribute with an empty value also returns "", so callers cannot tell
                // it from a missing one.
                return xe.Attribute(atrib).Value;
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Retonar texto do campo - Retorna o Defvalue se o campo estiver Vazio
        /// </summary>
        public static string Text(this Control obj)
        {
            XElement xe = XElement.Parse(obj.Tag.ToString());
            string defvalue = xe.Attribute("defvalue")?.Value ?? string.Empty;

            // Text that is empty or only whitespace falls back to defvalue. For example, "  " with
            // defvalue "0" returns "0", and with no defvalue it returns "".
            if (string.IsNullOrWhiteSpace(obj.Text))
            {
                return defvalue;
            }
            else
            {
                return obj.Text;
            }
        }

        public static string AliasIns(this Control obj)
        {
            XElement xe = XElement.Parse(obj.Tag.ToString());
            string alias = xe.Attribute("aliasins")?.Value;

            // A missing or empty aliasins falls back to the control's Name.
            if (string.IsNullOrEmpty(alias) || alias == "")
            {
                alias = obj.Name;
            }
            return alias;
        }
        public static string Alias(this Control obj)
        {
            XElement xe = XElement.Parse(obj.Tag.ToString());
            string alias = xe.Attribute("alias")?.Value;
            if (string.IsNullOrEmpty(alias) || alias == "")
            {
                alias = obj.Name;
            }
            else
            {
                // When the alias differs from Name, the result has the form "expression As name".
                // For example, alias "c.nome" on txtNome gives "c.nome As txtNome".
                if (alias != obj.Name)
                {
                    alias = alias + " As " + obj.Name;
                }
            }
            return alias;
        }

        public static string AliasWhere(this Control obj)
        {
            XElement xe = XElement.Parse(obj.Tag.ToString());
            string alias = xe.Attribute("alias")?.Value;
            // This returns the bare alias without the " As Name" suffix that Alias adds.
            if (string.IsNullOrEmpty(alias))
            {
                alias = obj.Name;
            }
            return alias;
        }

        public static string DBType(this Control obj)
        {
            XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
            // dbtype takes priority over kbtype, and the value is prefixed to form a type name:
            // "Int32" becomes "System.Int32". When both are missing, the call throws
            // NullReferenceException.
            if (xe.Attribute("dbtype") != null)
            {
                return $"System." + xe.Attribute("dbtype").Value;
            }
            else
            {
                return $"System." + xe.Attribute("kbtype").Value;

            }
        }
        public static int Decimal(this Control obj)
        {
            XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
            XAttribute decimalAttr = xe.Attribute("decimal");

            // A missing or empty decimal attribute gives 0, and a numeric one such as "2" gives 2.
            // Any other text is used as a key into ETL.Global.drDecimal, and that entry is
            // converted.
            if (decimalAttr == null || string.IsNullOrEmpty(decimalAttr.Value))
            {
                return 0;
            }
            else if (Funcs.IsNumeric(decimalAttr.Value))
            {
                return Convert.ToInt32(decimalAttr.Value);
            }
            else
            {
                return Convert.ToInt32(ETL.Global.drDecimal[decimalAttr.Value]);
            }
        }

        /// <summary>
        /// Verifica o atributo caption, tendo sucesso retorna o conteudo, caso contrário retorno o Name do controle 
        /// </summary>
        public static string Caption(this Control obj)
        {
            XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
            // A present but empty caption also falls back to Name.
            if (xe.Attribute("caption") != null && xe.Attribute("caption").Value != "")
            {
                return xe.Attribute("caption").Value;
            }
            else
            {
                return obj.Name;
            }
        }
        public static string Formated(this Control obj, bool boControl = true, object value = null)
        {
            try
            {
                XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
                // A missing format, unformat or kbtype attribute throws NullReferenceException,
                // and the catch then returns the control's text unchanged.
                string format = xe.Attribute("format").Value;
                if (format == "")
                {
                    return obj.Text;
                }
                string unformat = xe.Attribute("unformat").Value;
                string kbtype = xe.Attribute("kbtype").Value;
                // When boControl is true, the control's own text is formatted. Otherwise the given
                // value is formatted, or the text is returned when no value is given.
                if (boControl)
                {
                    return FragsComps.KeyBoard.FormataDados(obj.Text, format, kbtype, unformat);
                }
                else
                {
                    if (value != null)
                    {
                        return FragsComps.KeyBoard.FormataDados(value.ToString(), format, kbtype, unformat);
                    }
                    else
                    {
                        return obj.Text;
                    }
                }

            }
            catch
            {
                return obj.Text;
            }

        }

        public static string UnFormated(this Control obj)
        {
            try
            {
                string rs = obj.Text;
                // Obtém os caracteres de desformatação
                string unformat = obj.Attribute("unformat");
                // Remove cada caractere de desformatação da string
                foreach (char c in unformat)
                {
                    // Every character listed in unformat is removed. For example, "123.456-7" with
                    // unformat ".-" gives "1234567". A missing attribute reads as "", so the text
                    // is left unchanged.
                    rs = rs.Replace(c.ToString(), "");
                }
                return rs;
            }
            catch
            {
                return obj.Text;
            }
        }


        public static object DbValue(this Control obj)
        {
            try
            {
                XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
                // tipo is the full type name from dbtype or, when dbtype is absent, from kbtype,
                // and patr names the attribute it came from. The type attribute must be present,
                // or the catch below handles the exception.
                string tipo = xe.Attribute("dbtype") == null ? "System." + xe.Attribute("kbtype").Value : "System." + xe.Attribute("dbtype").Value;
                string patr = xe.Attribute("dbtype") == null ? "kbtype" : "dbtype";
                // For fragcheck fields the control must be a Galdenix.Check. Its Checked value is
                // returned as a bool, or as 1 or 0 when the type is Int32.
                if (xe.Attribute("type").Value == "fragcheck")
                {
                    if (xe.Attribute(patr).Value == "Boolean")
                    {
                        return ((Galdenix.Check)obj).Checked;
                    }

                    if (xe.Attribute(patr).Value == "Int32")
                    {
                        return Convert.ToInt32(((Galdenix.Check)obj).Checked);
                    }

                    return ((Galdenix.Check)obj).Checked;
                }

                else
                {
                    if (obj.Text != "")
                    {
                        if (xe.Attribute("unformat") == null)
                        {
                            // Type.GetType resolves only names it can find, such as
                            // "System.Int32". An unresolved name or text that cannot be converted
                            // ends in the catch.
                            return Convert.ChangeType(obj.Text, Type.GetType(tipo));
                        }
                        else
                        {
                            // This is a substring test against "DateTime.Date", so "DateTime",
                            // "Date" and even an empty type all parse as dates; "Time" is left
                            // to its own branch below.
                            if (xe.Attribute(patr).Value != "Time" && "DateTime.Date".Contains(xe.Attribute(patr).Value))
                            {
                                return Convert.ToDateTime(obj.Text);
                            }
                            else
                            {
                                if (xe.Attribute(patr).Value == "Time")
                                {
                                    // Only hours, minutes and seconds are kept. For example,
                                    // "14:30:05" gives a TimeSpan of 14:30:05.
                                    DateTime dt = Convert.ToDateTime(obj.Text);
                                    return new TimeSpan(dt.Hour, dt.Minute, dt.Second);
                                }
                                else
                                {
                                    // The characters listed in unformat are passed to
                                    // FragsComps.KeyBoard.ClearValue together with the text, and
                                    // the result is converted to the target type.
                                    return Convert.ChangeType(FragsComps.KeyBoard.ClearValue(obj.Text, xe.Attribute("unformat").Value), Type.GetType(tipo));

                                }
                            }
                        }
                    }
                    else
                    {
                        if (xe.Attribute("defvalue") != null)
                        {
                            // The default value is returned as the raw attribute string, without
                            // any conversion to the field's type.
                            return xe.Attribute("defvalue").Value;
                        }
                        else
                        {
                            return DBNull.Value;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure is reported in a message box titled with the control's name and
                // text, and DBNull is returned.
                MessageBox.Show(ex.Message, "DbValue " + obj.Name + " - " + obj.Text + " ");
                return DBNull.Value;
            }

        }
        public static object DrValue(this Control obj)
        {
            try
            {
                XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
                string tipo = xe.Attribute("dbtype") == null ? "System." + xe.Attribute("kbtype").Value : "System." + xe.Attribute("dbtype").Value;
                string patr = xe.Attribute("dbtype") == null ? "kbtype" : "dbtype";
                // fragcheck fields are handled by DbValue.
                if (xe.Attribute("type").Value == "fragcheck")
                {
                    return DbValue(obj);
                }
                else if (obj.Text != "")
                {
                    // String fields return their text exactly as typed, unlike DbValue, which
                    // passes the text through KeyBoard.ClearValue when an unformat attribute
                    // exists.
                    if (tipo == "System.String")
                    {
                        return obj.Text;
                    }
                    else
                    {
                        return DbValue(obj);
                    }
                }
                else
                {
                    if (xe.Attribute("defvalue") != null)
                    {
                        return xe.Attribute("defvalue").Value;
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "DrValue " + obj.Name + " - " + obj.Text + " ");
                return DBNull.Value;
            }

        }
        public static void SetAttribute(this Control obj, string atrib, string value)
        {
            try
            {
                XElement xe = new XElement(XElement.Parse(obj.Tag.ToString()));
                xe.SetAttributeValue(atrib, value);
                // Setting "defaultvalue" also sets "defvalue", which Text, DbValue and DrValue
                // read.
                if (atrib == "defaultvalue")
                {
                    xe.SetAttributeValue("defvalue", value);
                }
                // The changed XML is written back to the Tag. A null Tag or XML that fails to
                // parse is silently ignored and leaves the Tag unchanged.
                obj.Tag = xe.ToString();

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Processar os filhos do controle Entry
        /// </summary>
        /// <param name="root">Raiz de busca</param>
        /// <param name="Ctrls">Controles</param>
        /// <param name="Types">Tipos de controles para procura</param>
        /// <param name="Tag">Qual item do Tag da procuara</param>
        /// <param name="Arg">Argumentos de busca </param>
        /// <param name="boContains">Se return true se tiver os argumentos no tag, se for false retorna se não tiver o argumento</param>
        public static IEnumerable<Control> ControlsEntry(IEnumerable<Control> root, List<Control> Ctrls, string[] Types, string Tag, string[] Arg = null, string boContains = "[")
        {
            // The recursive calls share Ctrls. A control with a null Tag is skipped together with
            // its children.
            foreach (Control control in root)
            {
                if (control.Tag == null)
                {
                    continue;
                }

                // Controls whose short type name is listed are tested and their children are not
                // searched. Other controls are descended into only when their exact type is Panel.
                if (Types.Any(c => c == control.GetType().Name))
                {
                    var xe = new System.Xml.Linq.XElement(System.Xml.Linq.XElement.Parse(control.Tag.ToString()));
                    switch (boContains)
                    {
                        // "[" keeps controls whose attribute contains any argument, and throws if
                        // a control lacks the attribute; with no arguments it keeps the controls
                        // that have the attribute. "<>" keeps controls whose value differs
                        // from the first argument. "]" keeps controls whose value contains none of
                        // the arguments. Any other mode adds nothing.
                        case "[":
                            if (Arg == null ? xe.Attribute(Tag) != null : Arg.Any(X => xe.Attribute(Tag).Value.Contains(X)))
                            {
                                Ctrls.Add(control);
                            }
                            break;
                        case "<>":
                            // The "<>" mode reads Arg[0], so Arg must hold at least one element.
                            if (xe.Attribute(Tag) != null && xe.Attribute(Tag).Value != Arg[0])
                            {
                                Ctrls.Add(control);
                            }
                            break;
                        case "]":
                            if (xe.Attribute(Tag) != null && Arg.All(X => !xe.Attribute(Tag).Value.Contains(X)))
                            {
                                Ctrls.Add(control);
                            }
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    if (control.GetType() == typeof(Panel))
                    {
                        ControlsEntry(control.Controls.OfType<Control>(), Ctrls, Types, Tag, Arg, boContains);
                    }
                }
            }
            // Each result needs a Parent. Ordering by parent TabIndex and then TabIndex matches
            // the order SelectCtrls uses.
            var result = from u in Ctrls.AsEnumerable<Control>()
                         orderby u.Parent.TabIndex, u.TabIndex
                         select u;
            return result;
        }


    }


}
