/*
 * Wraps a borderless text box in a control that paints its own border. The inner box fills the
 * control inside a 2-pixel padding, which leaves room for the border that PaintComps.BorderControl
 * draws. Focus changes on the inner box invalidate the control, so the border is repainted in the
 * focus or normal color.
 */
using System.Linq;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using FragsComps;

namespace Galdenix
{
    public class Digits : UserControl
    {
        private Color? clrfocus;
        private int radius;
        private IContainer components;
        private TextBox BoxText;
        private ToolTip Tip = new ToolTip();
        private Color clrBorder = Color.White;

        public Digits()
        {
            InitializeComponent();
            this.BoxText.AutoSize = false;
            Tip.ShowAlways = true;
            Paint += Frags_Paint;
            BoxText.GotFocus += Frags_GotFocus;
            BoxText.LostFocus += Frags_LostFocus;

        }
        private void Frags_GotFocus(object sender, System.EventArgs e)
        {
            Invalidate();
        }

        private void Frags_LostFocus(object sender, System.EventArgs e)
        {
            Invalidate();
        }

        private void Frags_Paint(object sender, PaintEventArgs e)
        {
            var clr = clrBorder;
            // ContainsFocus is true while the inner box has focus; with no BorderFocus value set,
            // the border keeps BorderColor.
            if (ContainsFocus && clrfocus.HasValue)
            {
                clr = clrfocus.Value;
            }
            PaintComps.BorderControl(e, clr, ClientRectangle, radius, BoxText.BackColor);
        }

        public override string Text
        {
            get => BoxText.Text;
            set => BoxText.Text = value;
        }

        public Color BorderFocus
        {
            // Until it is set, this reports BorderColor, so reading it cannot show whether a
            // separate focus color exists.
            get => clrfocus ?? clrBorder;
            set => clrfocus = value;
        }

        public string TipText
        {
            set => Tip.SetToolTip(this.BoxText, value);
        }

        public Color BorderColor 
        { 
            get => clrBorder; 
            set => clrBorder = value; 
        }

        public void TipBrowse(string value)
        {
            // SingleOrDefault gives null when there is no Label child, which leaves the tooltip
            // unset, and throws if there are several.
            var lb = Controls.OfType<System.Windows.Forms.Label>().SingleOrDefault();
            if (lb != null)
            {
                Tip.SetToolTip(lb, value);
            }
        }

      
        public int Radius
        {
            get => radius;
            // The setter does not invalidate, so a new radius shows at the next repaint.
            set => radius = value;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.BoxText = new TextBox();
            this.SuspendLayout();
            // 
            // BoxText
            // 
            this.BoxText.BorderStyle = BorderStyle.None;
            this.BoxText.Dock = DockStyle.Fill;
            this.BoxText.Location = new Point(2, 2);
            this.BoxText.MaxLength = 0;
            this.BoxText.Name = "BoxText";
            this.BoxText.Size = new Size(121, 13);
            this.BoxText.TabIndex = 0;
            // 
            // Digits
            // 
            this.AutoScaleMode = AutoScaleMode.None;
            this.BackColor = Color.Transparent;
            this.Controls.Add(this.BoxText);
            this.DoubleBuffered = true;
            this.Name = "Digits";
            this.Padding = new Padding(2);
            this.Size = new Size(125, 20);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

    }
}
