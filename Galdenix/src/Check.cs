/*
 * Wraps a MeCheck checkbox in a user control with one pixel of padding, so that the control can
 * paint a frame around it. The frame is a flat or vertical-gradient border with a corner radius,
 * or a circle when Radius is negative. It uses the focus colour while the inner box has focus.
 * Focus changes on the inner box invalidate this control so the frame is redrawn. Clicks and the
 * Space key call the parent-form method named by OnClick. Tab, Enter and the arrow keys move focus
 * either to a handle stored in the XML held by Tag or along the tab order.
 */
using FragsComps;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Galdenix
{
    public partial class Check : UserControl
    {
        #region BoolColorBoxFocusEndRadio

        /// <summary>
        /// All start unset, and OnPaint draws a frame only once clrbox has a value. The Color
        /// property getters unwrap these fields with a cast.
        /// </summary>
        private Nullable<Color> bordercolor = null, clrfocus = null, clrend = null, clrbox = null;
        /// <summary>
        /// Zero by default. Positive values go to the painters as a corner radius, and negative
        /// values select the circular frame.
        /// </summary>
        private int radius = 0;

        #endregion BoolColorBoxFocusEndRadio

        #region METODOSCONSTRUCT

        public Check()
        {
            InitializeComponent();
            // The handlers are attached after InitializeComponent because BoxCheck exists only
            // once it has run.
            this.BoxCheck.Click += new EventHandler(BoxCheck_Click);
            this.BoxCheck.GotFocus += new EventHandler(this.gotfocus);
            this.BoxCheck.LostFocus += new EventHandler(this.lostfocus);
        }

        /// <summary>
        /// Invalidates this control rather than the box, because the frame is drawn in this
        /// control's padding around the box.
        /// </summary>
        private void gotfocus(object sender, EventArgs e)
        {
            //Pintado sobre el control
            this.Invalidate();
        }

        private void lostfocus(object sender, EventArgs e)
        {
            //Pintado sobre el control
            this.Invalidate();
        }

        #endregion METODOSCONSTRUCT

        #region EVENTOS

        protected override void OnPaint(PaintEventArgs e)
        {
            if (this.clrbox != null)
            {
                // The border colour is the default. It is swapped for the focus colour while the
                // inner box is focused, which is why the focus handlers invalidate.
                Color colfocus = (Color)this.bordercolor;
                if (this.BoxCheck.Focused == true)
                {
                    colfocus = (Color)this.clrfocus;
                }
                // A negative Radius switches to a circular frame whose radius is its absolute
                // value. With the size 70 by 20 and Radius -8, the centre is (35,10) and the radius is 8.
                if (this.radius < 0)
                {
                    Rectangle myrect = base.ClientRectangle;
                    Color[] colors = { (Color)this.clrbox, colfocus };
                    PaintComps.DrawCutCircle(e.Graphics, new Point(myrect.Width / 2, myrect.Height / 2), Math.Abs(this.radius), 0, colors);
                }
                else
                {
                    // With EndColor set, the frame is a vertical gradient ("v") from BoxColor to
                    // EndColor. Otherwise a flat border is drawn only while the control is
                    // enabled, so a disabled control without EndColor gets no frame.
                    if (this.clrend != null)
                    {
                        Color[] colors = { (Color)this.clrbox, (Color)this.clrend };
                        PaintComps.GradientPath(e, colfocus, base.ClientRectangle, this.radius, colors, "v");
                    }
                    else if (this.Enabled == true && this.clrbox != null)
                    {
                        PaintComps.BorderControl(e, colfocus, base.ClientRectangle, this.Radius, (Color)this.clrbox);
                    }
                    // Base painting runs only on the rectangular path; the circular path ends
                    // without it.
                    base.OnPaint(e);
                }
            }
        }

        /// <summary>
        /// Mono's container, when the field being left refuses its value as the focus passes into
        /// the inner box, keeps that field as this control's active control; the next focus given
        /// to this control then selects it here and throws "Cannot activate invisible or disabled
        /// control". That field is no child of this control, so it is let go first.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            const int WM_SETFOCUS = 0x7;
            // Acts only when the remembered active control lies outside this control, so a child
            // such as BoxCheck is left untouched.
            if (m.Msg == WM_SETFOCUS && ActiveControl != null && !Contains(ActiveControl))
            {
                // The field is reached through reflection by its non-public name. If no such field
                // exists, GetField returns null, the ?. skips the reset, and base handling runs
                // unchanged.
                typeof(ContainerControl).GetField("active_control", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)?.SetValue(this, null);
            }
            base.WndProc(ref m);
        }

        #endregion EVENTOS

        #region PROPIEDADES

        /// <summary>
        /// Text is exposed and serialized so the designer edits the inner box's caption rather than
        /// this control's own text.
        /// </summary>
        [Browsable(true), EditorBrowsable(EditorBrowsableState.Always), Bindable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public override string Text
        {
            get
            {
                return this.BoxCheck.Text;
            }
            set
            {
                this.BoxCheck.Text = value;
            }
        }

        public ContentAlignment TextAlign
        {
            get
            {
                return this.BoxCheck.TextAlign;
            }
            set
            {
                this.BoxCheck.TextAlign = value;
            }
        }

        public ContentAlignment CheckAlign
        {
            get
            {
                return this.BoxCheck.CheckAlign;
            }
            set
            {
                this.BoxCheck.CheckAlign = value;
            }
        }

        public bool Checked
        {
            get
            {
                return this.BoxCheck.Checked;
            }
            set
            {
                this.BoxCheck.Checked = value;
            }
        }

        /// <summary>
        /// Holds the name of a parent-form method. An empty string means clicks invoke nothing.
        /// </summary>
        private string onclick = "";

        public string OnClick
        {
            get
            {
                return this.onclick;
            }
            set
            {
                this.onclick = value;
            }
        }

        public Color BoxColor
        {
            get
            {
                return (Color)this.clrbox;
            }
            set
            {
                // The setter does not invalidate, so a new colour shows at the next repaint.
                // Setting BoxColor is what turns frame painting on.
                this.clrbox = value;
            }
        }

        public Color BorderColor
        {
            get
            {
                return (Color)this.bordercolor;
            }
            set
            {
                this.bordercolor = value;
            }
        }

        public Color BorderFocus
        {
            get
            {
                return (Color)this.clrfocus;
            }
            set
            {
                this.clrfocus = value;
            }
        }

        public Color EndColor
        {
            get
            {
                return (Color)this.clrend;
            }
            set
            {
                this.clrend = value;
            }
        }

        public int Radius
        {
            get
            {
                return this.radius;
            }
            set
            {
                this.radius = value;
            }
        }

        /// <summary>
        /// The tip is attached to BoxCheck, which fills the client area apart from the padding.
        /// TipLabel has only a setter.
        /// </summary>
        private ToolTip Tip = new ToolTip();

        public string TipLabel
        {
            set
            {
                this.Tip.SetToolTip(BoxCheck, value);
            }
        }

        #endregion PROPIEDADES

        #region METODOS

        private void BoxCheck_Click(object sender, EventArgs e)
        {
            this.ExecuteMetodo(this.onclick);
        }

        /// <summary>
        /// Looks up the method by name on the parent form's runtime type, ignoring case and
        /// searching only non-public instance methods, then passes this control as the single
        /// argument. For example, OnClick "chksave_click" would call a private ChkSave_Click whose
        /// one parameter accepts a Check. Any exception, whether from the lookup or from inside the
        /// method, is swallowed.
        /// </summary>
        private void ExecuteMetodo(string Metodo)
        {
            if (Metodo != "")
            {
                try
                {
                    ParentForm.GetType().InvokeMember(Metodo, System.Reflection.BindingFlags.InvokeMethod | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.IgnoreCase, null, this.ParentForm, new object[] { this });
                }
                catch
                {
                    return;
                }
            }
        }

        private bool FocusTab()
        {
            // Tag must hold XML text. When present, the tabfocus attribute is a window handle in
            // decimal; tabfocus="1312" focuses the control with that handle.
            XElement FichaH = new XElement(XElement.Parse(Tag.ToString()));
            string focS = FichaH.Attribute("tabfocus") == null ? "" : FichaH.Attribute("tabfocus").Value;
            // The loop body returns at once, so it acts as an if, and a stored handle takes
            // precedence over the tab order.
            while (focS != "")
            {
                Control.FromHandle(new IntPtr(Convert.ToInt32(focS))).Focus();
                return true;
            }
            // Otherwise focus goes to the next tab stop on the parent form, including nested
            // containers and wrapping past the end.
            ParentForm.SelectNextControl(this, true, true, true, true);
            return true;
        }

        private bool FocusShiftTab()
        {
            XElement FichaH = new XElement(XElement.Parse(Tag.ToString()));
            string focS = FichaH.Attribute("shiftfocus") == null ? "" : FichaH.Attribute("shiftfocus").Value;
            while (focS != "")
            {
                Control.FromHandle(new IntPtr(Convert.ToInt32(focS))).Focus();
                return true;
            }
            // Mirrors FocusTab in reverse, but it searches Parent rather than ParentForm, so the
            // move stays inside the immediate container.
            Parent.SelectNextControl(this, false, true, true, true);
            return true;
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            switch (keyData)
            {
                // Each listed key returns true, so it is consumed here. Enter, Down and Right act
                // like Tab, while Up and Left act like Shift+Tab.
                case Keys.Tab: FocusTab(); return true;
                case Keys.Enter: FocusTab(); return true;
                case Keys.Down: FocusTab(); return true;
                case Keys.Right: FocusTab(); return true;
                case Keys.Up: FocusShiftTab(); return true;
                case Keys.Left: FocusShiftTab(); return true;
                case Keys.Shift | Keys.Tab: FocusShiftTab(); return true;
                // Space is consumed here, so the state is flipped by hand and the OnClick method
                // is called just as a mouse click would call it.
                case Keys.Space:
                    this.Checked = !this.Checked;
                    this.ExecuteMetodo(this.onclick);
                    return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        #endregion METODOS
    }

    /// <summary>
    /// A checkbox that never draws focus cues, because Check shows focus through its frame colour
    /// instead.
    /// </summary>
    public class MeCheck : CheckBox
    {
        protected override bool ShowFocusCues
        {
            get
            {
                return false;
            }
        }

    }
}
