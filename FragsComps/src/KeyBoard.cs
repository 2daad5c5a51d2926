/*
 * Static helpers for WinForms text input and keyboard handling. KeybPaste reads an XML element
 * stored as a string in a TextBox's Tag (attributes unformat, format, kbtype), strips mask
 * characters from the clipboard text with ClearValue, and routes typed values through
 * FormataDados. FormataDados then dispatches by type name to numeric, date, datetime or time
 * parsing, or to the '#' mask filler TextFormat. TextKeyPress filters typed characters by the same
 * type names, KeybCopy copies a control's text to the clipboard, and SendTab turns Enter into a
 * move to the next control.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using System.Windows.Forms;

namespace FragsComps
{
    public class KeyBoard
    {
        /// <summary>
        /// Removes every occurrence of each single character in ufmt, not ufmt as a whole
        /// substring, e.g. "12.345-6" with ".-" gives "123456"; an empty ufmt returns Text
        /// unchanged.
        /// </summary>
        public static string ClearValue(string Text, string ufmt)
        {
            foreach (char a in ufmt)
            {
                Text = Text.Replace(a.ToString(), "");
            }
            return Text;
        }
        public static bool KeybCopy(Control C)
        {
            // The clipboard is cleared first, so copying from a control with empty text leaves the
            // clipboard empty rather than keeping its previous contents. The method always returns
            // true.
            Clipboard.Clear();
            if (!string.IsNullOrEmpty(C.Text))
                Clipboard.SetText(C.Text);
            return true;
        }
        public static bool KeybPaste(TextBox C)
        {
            // Tag must hold the string form of a single XML element, since it is parsed here;
            // kbtype defaults to "String", which falls to the default branch below.
            var vTag = new XElement(XElement.Parse(C.Tag.ToString()));
            var vUnFmt = (vTag.Attribute("unformat") == null) ? "" : vTag.Attribute("unformat").Value;
            var vFmt = (vTag.Attribute("format") == null) ? "" : vTag.Attribute("format").Value;
            var vType = (vTag.Attribute("kbtype") == null) ? "String" : vTag.Attribute("kbtype").Value;
            var vQt = C.MaxLength;
            string vValue = Clipboard.GetText();

            // Every typed branch follows the same three steps: strip the mask characters, format
            // with FormataDados, then strip mask characters again from a non-empty result. The
            // control therefore receives the formatted value without its mask characters, and
            // receives "" when FormataDados rejects the input.
            switch (vType.ToLower())
            {
                case "number":
                case "float":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                case "decimal":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                case "integer":
                case "int64":
                case "int32":
                case "int16":
                case "double":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                case "date":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                case "datetime":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                case "time":
                    vValue = ClearValue(vValue, vUnFmt);
                    vValue = FormataDados(vValue, vFmt, vType, vUnFmt);
                    if (vValue != "")
                        vValue = ClearValue(vValue, vUnFmt);
                    break;
                default:
                    //--> Escape editMask chars
                    vValue = ClearValue(vValue, vUnFmt);
                    // Truncation to MaxLength happens before the multiline append, so only the
                    // pasted part is limited.
                    if (vValue.Length > vQt)
                        vValue = vValue.Substring(0, vQt);
                    //-->
                    //--> Apenda informação em campo Grid de memo
                    if (C.Multiline)
                        vValue = C.Text + vValue;
                    break;
            }
            // The "tag" attribute is reset to empty and the element is written back to Tag as a
            // string, in the same form that this method parses on the next paste.
            vTag.SetAttributeValue("tag", "");
            C.Text = vValue;
            C.Tag = vTag.ToString();
            return true;
        }
        /// <summary>
        /// Sets e.Handled to reject a key before it reaches the TextBox. Text and CurPos describe
        /// the content and caret position before the key is applied, and qdec is the number of
        /// decimal places allowed for the fractional types.
        /// </summary>
        public static void TextKeyPress(KeyPressEventArgs e, string Text, string TextType, int qdec, int CurPos)
        {
            var g_Numerals = "01234567890";
            bool isNumeric = g_Numerals.Contains(e.KeyChar);

            switch (TextType.ToLower())
            {
                case "decimal":
                case "double":
                case "number":
                case "float":
                    string sep =  CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                    if (isNumeric)
                    {
                        // A digit typed left of the separator is always accepted. Right of it, the
                        // key is rejected once the separator plus its digits exceed qdec, e.g.
                        // "12,3" with qdec 2 gives 4-2=2 and is accepted, while "12,34" gives 3
                        // and is rejected.
                        int poss = Text.IndexOf(sep);
                        if (poss > -1)
                        {
                            if (CurPos <= poss)
                                return;
                            if ((Text.Length - poss) > qdec)
                            {
                                e.Handled = true;
                                return;
                            }
                        }
                    }
                    else if (e.KeyChar == Convert.ToChar(sep)) 
                    {
                        // Only one separator is allowed, and it may not be inserted where more
                        // than qdec characters would follow it, e.g. "12345" with the caret at 1
                        // and qdec 2 gives 4 and is rejected.
                        if (Text.Contains(sep))
                        {
                            e.Handled = true;
                            return;
                        }
                        else if (Text.Length - CurPos > qdec)
                        {
                            e.Handled = true;
                            return;
                        }
                        else
                        {
                            return;
                        }
                    }
                    else if (e.KeyChar == '-' && TextType.ToLower() == "number")
                    {
                        // A minus sign is accepted only for "number", only once, and only at caret
                        // position 0; any other non-digit key for these fractional types is
                        // rejected.
                        if (Text.Contains("-"))
                        {
                            e.Handled = true;
                            return;
                        }
                        else if (CurPos > 0)
                        {
                            e.Handled = true;
                            return;
                        }
                    }
                    else
                        e.Handled = true;
                    return;
                case "integer":
                case "int64":
                case "int32":
                case "int16":
                    if (!isNumeric)
                        e.Handled = true;
                    return;
                case "date":
                case "time":
                case "datetime":
                    // Date and time fields accept digits only, so any separators have to come from
                    // the format applied later.
                    if (!isNumeric)
                        e.Handled = true;
                    break;
            }
        }
        /// <summary>
        /// Returns Valor unchanged when either Valor or Formato is empty, returns "" when parsing
        /// fails, and otherwise returns the value rendered with Formato.
        /// </summary>
        public static string FormataDados(string Valor, string Formato, string Typevb, string UFormato)
        {
            if (Valor == "")
                return Valor;
            if (Formato == "")
                return Valor;

            switch (Typevb.ToLower())
            {
                case "decimal":
                case "integer":
                case "double":
                case "number":
                case "float":
                case "int16":
                case "int32":
                case "int64":
                     // Here UFormato is removed as one whole substring, unlike ClearValue. The
                     // value is parsed as decimal in the current culture and formatted through a
                     // composite string, e.g. "12" with Formato "0.00" gives "12.00" where the
                     // decimal separator is '.'.
                     if (!string.IsNullOrEmpty(UFormato))
                         Valor = Valor.Replace(UFormato, "");
                    try
                    {
                        decimal vCastV = Convert.ToDecimal(Valor, CultureInfo.CurrentCulture);
                        Valor = string.Format("{0:" + Formato + "}", vCastV);
                    }
                    catch
                    {
                        Valor = "";
                    }
                    break;
                case "date":
                    // The mask characters are stripped from both the format and the value so that
                    // they match, e.g. Formato "dd/MM/yyyy" with UFormato "/" parses eight bare
                    // digits with "ddMMyyyy". Any text after the first space is dropped before
                    // parsing.
                    string vFmt = ClearValue(Formato, UFormato);
                    Valor = ClearValue(Valor, UFormato);
                    Valor = Valor.Split(' ')[0];
                    try
                    {
                        Valor = DateTime.ParseExact(Valor, vFmt, CultureInfo.CurrentCulture).ToString(Formato, CultureInfo.CurrentCulture);
                    }
                    catch (Exception e)
                    {
                        Console.Write(e.Message + Environment.NewLine + Valor);
                        Valor = "";
                    }
                    break;
                case "datetime":
                    CultureInfo provider = CultureInfo.InvariantCulture;
                    try
                    {
                        DateTime rt;
                        // A free parse in the current culture is tried first; only if it fails is
                        // the value matched against the format with mask characters removed.
                        // Output uses the invariant culture.
                        if (DateTime.TryParse(Valor, out rt))
                        {
                            Valor = rt.ToString(Formato, provider);
                        }
                        else
                        {
                            Valor = ClearValue(Valor, UFormato);
                            var vFmtFrm = ClearValue(Formato, UFormato);
                            DateTime parsedDate;
                            DateTime.TryParseExact(Valor, vFmtFrm, provider, DateTimeStyles.None, out parsedDate);
                            Valor = parsedDate.ToString(Formato, provider);
                        }
                    }
                    catch (Exception e)
                    {
                        Console.Write(e.Message + Environment.NewLine + Valor);
                        Valor = "";
                    }
                    break;
                case "time":
                    // Short inputs are padded to four digits before the mask characters are
                    // stripped, e.g. "930" becomes "0930" and "9" or "09" becomes "0900". With
                    // Formato "HH:mm" and UFormato ":", "930" parses by "HHmm" and renders as
                    // "09:30".
                    if (Valor.Length == 3)
                        Valor = "0" + Valor;
                    else if (Valor.Length == 2)
                        Valor = Valor + "00";
                    else if (Valor.Length == 1)
                        Valor = "0" + Valor + "00";

                    var vFmt1 = FragsComps.KeyBoard.ClearValue(Formato, UFormato);
                    Valor = FragsComps.KeyBoard.ClearValue(Valor, UFormato);

                    if (DateTime.TryParseExact(Valor, new[] { "HHmmss", vFmt1 }, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dtx))
                    {
                        Valor = dtx.ToString(Formato, CultureInfo.CurrentCulture);
                    }
                    else
                    {
                        Valor = "";
                    }
                    break;
                default:
                    // For the special format value "cnpjcpf", the mask is chosen by the length of
                    // the raw value before stripping: 14 characters select the first mask, and any
                    // other length selects the second.
                    if (Formato == "cnpjcpf")
                    {
                        if (Valor.Length == 14)
                            Formato = "##.###.###/####-##";
                        else
                            Formato = "###.###.###-##";
                    }
                    Valor = TextFormat(FragsComps.KeyBoard.ClearValue(Valor, UFormato), Formato);
                    break;
            }
            return Valor;
        }
        /// <summary>
        /// Walks the mask once. Each '#' takes the next input character, and every other mask
        /// character is copied literally. Input beyond the mask is dropped, and when the input runs
        /// out, the remaining '#' produce nothing while literals are still appended, e.g. "12345"
        /// with "##-##" gives "12-34" and "12" gives "12-".
        /// </summary>
        public static string TextFormat(string input, string mask)
        {
            if (string.IsNullOrEmpty(input))
                return input;
            if (string.IsNullOrEmpty(mask))
                return input;
            string output = string.Empty;
            int index = 0;
            foreach (var m in mask)
            {
                if (m == '#')
                {
                    if (index < input.Length)
                    {
                        output += input[index];
                        index++;
                    }
                }
                else
                    output += m;
            }
            return output;
        }
        public static void SendTab(object sender, KeyEventArgs e)
        {
            if (e.KeyData == Keys.Enter)
            {
                // Enter is suppressed so the control does not beep or insert a newline. Focus
                // moves forward within the parent's tab order to the next tab stop, including
                // nested controls and wrapping to the first.
                e.SuppressKeyPress = true;
                Control nextControl = (Control) sender;
                nextControl.Parent.SelectNextControl(nextControl, true, true, true, true);
            }
        }

    }
}
