/*
 * Extension helpers for forms, controls and plain objects. One calls a form's non-public instance
 * method by name through a delegate, and another applies a '#' mask to raw text. Others fill null
 * string properties with defaults and copy a list of properties to the clipboard. LoadMoment walks
 * a control's children recursively through nested Panels, sets Visible and Enabled from the "v"
 * and "e" attributes of each Tag's XML, and can clear the fields. Ancestors lazily yields a
 * control's chain of parents.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;

namespace OForm
{
    /// <summary>
    /// Cria extenssões para o Form
    /// </summary>
    public static class ext
    {
        public static object InvocarMetodo(Form formulario, string nomeMetodo, object[] argumentos)
        {

            // The lookup covers only non-public instance methods and ignores case, so "salvar"
            // finds a private method named Salvar.
            MethodInfo metodo = formulario.GetType().GetMethod(nomeMetodo, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.IgnoreCase);
            if (metodo == null)
            {
                throw new ArgumentException("Método não encontrado: " + nomeMetodo);
            }
            // The method must match FormDelegate, taking one object[] parameter, or CreateDelegate
            // throws ArgumentException.
            var del = (FormDelegate)Delegate.CreateDelegate(typeof(FormDelegate), formulario, metodo);
            var retorno = del(argumentos);
            return (metodo.ReturnType == typeof(void)) ? null : retorno;
        }

        /// <summary>
        /// Aplica a mascara em um texto puro
        /// </summary>
        public static string FormatMask(this string input, string mask)
        {
            if (string.IsNullOrEmpty(input)) return input;
            if (string.IsNullOrEmpty(mask)) return input;

            string result = string.Empty;
            int input_idx = 0;

            // Each '#' takes the next input character and every other mask character is copied as
            // it is. "12345678" with mask "#####-###" gives "12345-678". "123" with mask "##-##"
            // gives "12-3", because a '#' with no input left adds nothing. Input longer than the
            // mask is dropped.
            foreach (var m in mask)
            {
                if (m == '#')
                {
                    if (input_idx < input.Length)
                    {
                        result = result + input[input_idx];
                        input_idx++;
                    }
                }
                else
                {
                    result = result + m;
                }
            }
            return result;
        }

        /// <summary>
        /// Inicia com vazio(string) ou 0(numeric) as propriedasdes dos tipos de dados (temporario)
        /// </summary>
        /// <typeparam name="T">Qualquer classe</typeparam>
        /// <param name="target">Classe</param>
        public static void ClassInit<T>(this T target) where T : class
        {
            var propertiesToSet = target.GetType()
                                        .GetProperties()
                                        .Where(pi => pi.CanRead && pi.CanWrite);

            foreach (var property in propertiesToSet)
            {
                var value = property.GetValue(target, null);
                // Only public properties that are both readable and writable and currently null
                // receive a default, chosen by the declared property type. Properties of other
                // types stay null.
                if (value == null)
                {
                    if (property.PropertyType == typeof(string))
                    {
                        property.SetValue(target, "", null);
                    }
                    else if (property.PropertyType == typeof(Int32) || property.PropertyType == typeof(int))
                    {
                        property.SetValue(target, 0, null);
                    }
                    else if (property.PropertyType == typeof(Boolean))
                    {
                        property.SetValue(target, false, null);
                    }
                }
            }
        }

        /// <summary>
        /// Debuga os parametros do Objeto ou Class 
        /// </summary>
        /// <typeparam name="T">Qualquer Class</typeparam>
        /// <param name="target">Class</param>
        public static void DebugClass<T>(this T target) where T : class
        {
            var propertiesToSet = target.GetType()
                                        .GetProperties()
                                        .Where(pi => pi.CanRead && pi.CanWrite);
            StringBuilder sb = new StringBuilder();


            foreach (var property in propertiesToSet)
            {
                // Each line holds a name and a type name separated by " - " and ends with "\r".
                sb.Append(property.Name + " - " + property.PropertyType.Name + "\r");
            }
            // Clipboard calls need an STA thread, and SetText throws when the text is empty, as it
            // is for a type with no matching properties.
            Clipboard.Clear();
            Clipboard.SetText(sb.ToString());
        }

        /// <summary>
        /// Carrega os momentos
        /// </summary>
        /// <param name="root">Painel</param>
        public static void LoadMoment(this Control root, bool clear = false)
        {
            foreach (Control control in root.Controls)
            {
                // Mono's ErrorProvider icon window has no Tag and is no field.
                if (control.Tag == null) continue;

                XElement xe = new XElement(XElement.Parse(control.Tag.ToString()));
                // The "v" and "e" attributes must exist and hold "true" or "false" in any letter
                // case, or parsing throws and stops the walk.
                control.Visible = Convert.ToBoolean(xe.Attribute("v").Value);
                control.Enabled = Convert.ToBoolean(xe.Attribute("e").Value);
                if (clear)
                {
                    switch (control)
                    {
                        // The when clauses require the exact type, so subclasses of TextBox,
                        // Galdenix.Check and CheckedListBox are not cleared.
                        case TextBox tb when control.GetType() == typeof(TextBox):
                            control.Text = "";
                            xe.SetAttributeValue("tag", "");
                            control.Tag = xe.ToString();
                            break;
                        case Label lb:
                            if (xe.Attribute("fix") == null)
                            {
                                control.Text = "";
                            }
                            break;
                        case Galdenix.Check ck when control.GetType() == typeof(Galdenix.Check):
                            ck.Checked = false;
                            break;
                        case CheckedListBox clb when control.GetType() == typeof(CheckedListBox):
                            // Every item is unchecked by index. The item count is read once before
                            // the loop.
                            for (int i = clb.Items.Count, j = 0; j < i; j++)
                            {
                                clb.SetItemChecked(j, false);
                            }
                            break;
                        default:
                            break;
                    }
                }
                // The recursion passes clear down and descends only into controls whose exact type
                // is Panel.
                if (control.GetType() == typeof(Panel))
                {
                    LoadMoment(control, clear);
                }
            }
        }
        /// <summary>
        /// Retorna os controles pais do controle atual
        /// </summary>
        public static IEnumerable<Control> Ancestors(this Control root)
        {
            // Parents are yielded lazily from the nearest outward, ending at the top-level
            // control, which has no Parent.
            var parent = root.Parent;
            while (parent != null)
            {
                yield return parent;
                parent = parent.Parent;
            }
        }

        private delegate object FormDelegate(object[] argumentos);
    }
}
