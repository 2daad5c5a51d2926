using FragsComps;
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Galdenix
{
    /// <summary>
    /// Box with a caption (its inner BoxLabel). A click, Enter or Space runs the parent form's
    /// non-public method named in OnClick (case ignored) with this button as the only argument;
    /// unless that method returns False, focus then goes to GoFocus.
    /// </summary>
    public class Button : UserControl
    {
        private System.Windows.Forms.Label BoxLabel = new System.Windows.Forms.Label { Name = "BoxLabel", Dock = DockStyle.Fill, BackColor = Color.Transparent };
        private ToolTip Tip = new ToolTip();
        private string tiplabel = "";
        private string gofocus = "";

        public Button()
        {
            this.BackColor = Color.Transparent;
            this.Padding = new Padding(2);
            this.Controls.Add(BoxLabel);
            this.Click += (s, e) => ExecuteMetodo();
            BoxLabel.Click += (s, e) => ExecuteMetodo();
        }

        public override string Text
        {
            get => BoxLabel.Text;
            set => BoxLabel.Text = value;
        }

        public new string OnClick { get; set; } = "";

        public string TipLabel
        {
            get => tiplabel;
            set => Tip.SetToolTip(BoxLabel, tiplabel = value);
        }

        /// <summary>
        /// Where focus goes after the click: a control name, or a window handle (IntPtr, number or
        /// its text). Read back as text.
        /// </summary>
        public object GoFocus
        {
            get => gofocus;
            set => gofocus = Convert.ToString(value);
        }

        /// <summary>
        /// Fill of the box; while it is unset nothing is painted behind the caption.
        /// </summary>
        public Color BoxColor { get; set; }

        public Color BorderColor { get; set; }

        /// <summary>
        /// Focus as Windows gives it (the field left validates): Mono's container keeps its active
        /// control when a box without a selectable child is focused, so the box becomes it here.
        /// </summary>
        public new bool Focus()
        {
            if (Parent?.GetContainerControl() is ContainerControl cc)
            {
                cc.ActiveControl = this;
            }
            return base.Focus();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (!BoxColor.IsEmpty)
            {
                PaintComps.BorderControl(e, BorderColor, ClientRectangle, 0, BoxColor);
            }
            base.OnPaint(e);
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData != Keys.Enter && keyData != Keys.Space)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            ExecuteMetodo();
            return true;
        }

        private void ExecuteMetodo()
        {
            if (string.IsNullOrEmpty(OnClick))
            {
                return;
            }
            try
            {
                object r = ParentForm.GetType().InvokeMember(OnClick, BindingFlags.InvokeMethod | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase, null, ParentForm, new object[] { this });
                if (r is false || gofocus == "")
                {
                    return;
                }
                Control c = long.TryParse(gofocus, out long h) ? FromHandle(new IntPtr(h)) : ParentForm.Controls.Find(gofocus, true).FirstOrDefault();
                c?.Focus();
            }
            catch (Exception ex)
            {
                MessageBox.Show((ex.InnerException ?? ex).Message, "Chamada de Funções", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }
    }
}
