using System;
using System.Drawing;
using System.Windows.Forms;

namespace Galdenix
{
    public class Button : UserControl
    {
        public new string OnClick { get; set; }
        public string TipLabel { get; set; }
        public object GoFocus { get; set; }
        public Color BoxColor { get; set; }
        public Color BorderColor { get; set; }
    }
}
