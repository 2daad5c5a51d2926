// Stand-in for CButtonLib.CButton, the third-party button control the designers use, which no
// registry serves. It keeps the properties the designers set, paints itself plainly (fill, border,
// text) and raises ClickButtonArea when it is clicked with the mouse.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;

namespace CButtonLib
{
    public class cBlendItems
    {
        public Color[] iColor { get; set; } = new Color[0];
        public float[] iPoint { get; set; } = new float[0];
    }

    public class CornersProperty
    {
        public short All { get; set; }
        public short LowerLeft { get; set; }
        public short LowerRight { get; set; }
        public short UpperLeft { get; set; }
        public short UpperRight { get; set; }
    }

    public class cFocalPoints
    {
        public float CenterPtX { get; set; } = 0.5f;
        public float CenterPtY { get; set; } = 0.5f;
    }

    public class CButton : Control
    {
        public enum eFocus { }

        public CButton()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
        }

        public event MouseEventHandler ClickButtonArea;

        public CornersProperty Corners { get; } = new CornersProperty();
        public cFocalPoints FocalPoints { get; } = new cFocalPoints();
        public cBlendItems ColorFillBlend { get; set; } = new cBlendItems();
        public Color ColorFillSolid { get; set; } = SystemColors.Control;
        public Color BorderColor { get; set; } = Color.DarkGray;
        public bool BorderShow { get; set; } = true;
        public eFocus ShowFocus { get; set; }
        public bool DesignerSelected { get; set; }
        public ContentAlignment ImageAlign { get; set; } = ContentAlignment.MiddleCenter;
        public int ImageIndex { get; set; } = -1;
        public Size ImageSize { get; set; }
        public ContentAlignment SideImageAlign { get; set; }
        public Size SideImageSize { get; set; }
        public ContentAlignment TextAlign { get; set; } = ContentAlignment.MiddleCenter;
        public Padding TextMargin { get; set; }
        public Color TextShadow { get; set; } = Color.White;
        public bool TextShadowShow { get; set; }
        public TextRenderingHint TextSmoothingMode { get; set; }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (Enabled && e.Button == MouseButtons.Left) ClickButtonArea?.Invoke(this, e);
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }
        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); Invalidate(); }
        protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); Invalidate(); }

        /// <summary>
        /// This stub paints a plain square rectangle and never reads Corners, FocalPoints or the
        /// image settings, whereas the CButtonLib control rounds its corners from Corners and draws
        /// its images where the alignment properties place them.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            var r = new Rectangle(0, 0, Width - 1, Height - 1);
            var blend = ColorFillBlend;
            if (blend != null && blend.iColor.Length > 1 && blend.iColor.Length == blend.iPoint.Length && r.Height > 0)
                using (var b = new LinearGradientBrush(ClientRectangle, blend.iColor[0], blend.iColor[blend.iColor.Length - 1], LinearGradientMode.Vertical))
                {
                    b.InterpolationColors = new ColorBlend { Colors = blend.iColor, Positions = blend.iPoint };
                    e.Graphics.FillRectangle(b, ClientRectangle);
                }
            else if (ColorFillSolid.A > 0)
                using (var b = new SolidBrush(ColorFillSolid)) e.Graphics.FillRectangle(b, ClientRectangle);
            if (BorderShow)
                using (var p = new Pen(BorderColor)) e.Graphics.DrawRectangle(p, r);
            var t = Rectangle.FromLTRB(TextMargin.Left, TextMargin.Top, Width - TextMargin.Right, Height - TextMargin.Bottom);
            var f = Flags(TextAlign);
            e.Graphics.TextRenderingHint = TextSmoothingMode;
            if (TextShadowShow) TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(t.X + 1, t.Y + 1, t.Width, t.Height), TextShadow, f);
            TextRenderer.DrawText(e.Graphics, Text, Font, t, Enabled ? ForeColor : SystemColors.GrayText, f);
            if (Focused && ShowFocus != 0) ControlPaint.DrawFocusRectangle(e.Graphics, Rectangle.Inflate(ClientRectangle, -3, -3));
        }

        static TextFormatFlags Flags(ContentAlignment a)
        {
            var f = TextFormatFlags.WordBreak | TextFormatFlags.EndEllipsis;
            if ((a & (ContentAlignment.TopCenter | ContentAlignment.MiddleCenter | ContentAlignment.BottomCenter)) != 0) f |= TextFormatFlags.HorizontalCenter;
            if ((a & (ContentAlignment.TopRight | ContentAlignment.MiddleRight | ContentAlignment.BottomRight)) != 0) f |= TextFormatFlags.Right;
            if ((a & (ContentAlignment.MiddleLeft | ContentAlignment.MiddleCenter | ContentAlignment.MiddleRight)) != 0) f |= TextFormatFlags.VerticalCenter;
            if ((a & (ContentAlignment.BottomLeft | ContentAlignment.BottomCenter | ContentAlignment.BottomRight)) != 0) f |= TextFormatFlags.Bottom;
            return f;
        }
    }
}
