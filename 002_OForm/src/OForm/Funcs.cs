using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Linq;

namespace OForm
{
    public static class Funcs
    {
        static Exception Todo() => new NotImplementedException("SKELETON");
        public static bool XESeletor(Control.ControlCollection ctrls, string name) => throw Todo();
        public static void XESetCtrls(Control.ControlCollection ctrls, List<XElement> childs) => throw Todo();
        public static void XEControlsProp(Control ctrl, XElement xe, bool setTag) => throw Todo();
        public static void TextValidating(object sender, CancelEventArgs e) => throw Todo();
        public static void TextValidated(object sender, EventArgs e) => throw Todo();
        public static void TextLeave(object sender, EventArgs e) => throw Todo();
        public static void TextEnter(object sender, EventArgs e) => throw Todo();
        public static bool TextTabEnter(Control ctrl) => throw Todo();
        public static bool TextShiftTab(Control ctrl) => throw Todo();
        public static void DelFormquery(string form) => throw Todo();
        public static void ExitForm() => throw Todo();
        public static void DROfControls(IEnumerable<Control> ctrls, DataRow row) => throw Todo();
        public static void DRControls(DataRow row, Control form) => throw Todo();
        public static void OfControlsDR(IEnumerable<Control> ctrls, DataRow row) => throw Todo();
        public static bool VDActiveControl(Control ctrl) => throw Todo();
        public static string DBNumber(Control ctrl) => throw Todo();
        public static bool ReadTable(Control ctrl) => throw Todo();
        public static object CellValue(DataGridViewCell cell) => throw Todo();
        public static object CtrlValue(Control ctrl) => throw Todo();
        public static bool IsNumeric(object value) => throw Todo();
        public static void ClearRelation(Control ctrl) => throw Todo();
        public static IntPtr FindControlByName(Control parent, string name) => throw Todo();
        public static Image LoadImage(string name, ref Size size, string folder) => throw Todo();
        public static Type StringType(object value) => throw Todo();
        public static bool HasWritePermission(string path) => throw Todo();
        public static string DecriptoMessage(string text) => throw Todo();
        public static void SetNumFormats(XElement col) => throw Todo();
    }
}
