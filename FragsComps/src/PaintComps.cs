/*
 * Custom GDI+ painting helpers for WinForms controls. RoundedCornerRectangle builds a closed path
 * of four corner arcs, or a plain rectangle. BorderControl fills that path with a solid brush and
 * GradientPath fills it with a two-colour linear gradient; both then stroke a 1-pixel border.
 * DrawCutCircle draws a filled circle with a horizontal chord cutting off its bottom segment.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace FragsComps
{
    public class PaintComps
    {
        /// <summary>
        /// CurveDiameter is the corner arcs' diameter, not a radius; 0 gives a plain rectangle.
        /// </summary>
        static void RoundedCornerRectangle(RectangleF r, GraphicsPath pathRegion, int CurveDiameter)
        {
            pathRegion.StartFigure();
            if (CurveDiameter == 0)
                pathRegion.AddRectangle(r);
            else
            {
                // The arcs run clockwise from top-left (180°) to top-right, bottom-right and
                // bottom-left, and GDI+ joins consecutive arcs with straight edges. CloseFigure
                // then adds the left edge.
                pathRegion.AddArc(r.X, r.Y, CurveDiameter, CurveDiameter, 180.0F, 90.0F);
                pathRegion.AddArc(r.Right - CurveDiameter, r.Y, CurveDiameter, CurveDiameter, 270.0F, 90.0F);
                pathRegion.AddArc(r.Right - CurveDiameter, r.Bottom - CurveDiameter, CurveDiameter, CurveDiameter, 0.0F, 90.0F);
                pathRegion.AddArc(r.X, r.Bottom - CurveDiameter, CurveDiameter, CurveDiameter, 90.0F, 90.0F);
            }
            pathRegion.CloseFigure();
        }

        public static void BorderControl(PaintEventArgs e, Color ColorBorder, Rectangle RectRegion, int Curve, Color ColorBack)
        {
            var pathRegion = new GraphicsPath(FillMode.Alternate);
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half;
            RoundedCornerRectangle(RectRegion, pathRegion, Curve);
            var rf = pathRegion.GetBounds();
            try
            {
                // Shrinks the path by one pixel in each dimension and shifts it by half the pen
                // width, so the 1-pixel stroke stays inside the control's bounds, e.g. a width of
                // 100 scales by 0.99 and draws 99 pixels wide starting at 0.5.
                float scaleX = 1.0F - 1.0F / rf.Width;
                float scaleY = 1.0F - 1.0F / rf.Height;

                using (var pen = new Pen(ColorBorder, 1f))
                {
                    using (Brush brush = new SolidBrush(ColorBack))
                    {
                        using (var m = new Matrix(scaleX, 0, 0, scaleY, pen.Width / 2.0f, pen.Width / 2.0f))
                        {
                            {
                                // The transform stays set on e.Graphics after this method returns,
                                // so later drawing in the same paint handler is scaled as well.
                                e.Graphics.Transform = m;
                                e.Graphics.FillPath(brush, pathRegion);
                                e.Graphics.DrawPath(pen, pathRegion);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any drawing exception is shown to the user in a message box rather than
                // propagated.
                MessageBox.Show(ex.Message);
            }
        }

        public static void GradientPath(PaintEventArgs e, Color ColorBorder, Rectangle RectRegion, int Curve, Color[] Colors, string Direction)
        {
            var pathRegion = new GraphicsPath(FillMode.Alternate);
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half;
            RoundedCornerRectangle(RectRegion, pathRegion, Curve);
            var rf = pathRegion.GetBounds();
            try
            {
                // The gradient runs from the origin rather than from RectRegion's location: top to
                // bottom by default, and left to right only for Direction "h". Colors must hold at
                // least two entries, and only the first two are used.
                Point start = new Point(0, 0);
                Point end = new Point(0, (int)rf.Height);
                if (Direction == "h")
                {
                    end = new Point((int)rf.Width, 0);
                }
                float scaleX = 1.0f - 1.0f / rf.Width;
                float scaleY = 1.0f - 1.0f / rf.Height;

                using (var pen = new Pen(ColorBorder, 1f))
                {
                    using (Brush brush = new LinearGradientBrush(start, end, Colors[0], Colors[1]))
                    {
                        using (var m = new Matrix(scaleX, 0, 0, scaleY, pen.Width / 2.0f, pen.Width / 2.0f))
                        {
                            e.Graphics.Transform = m;
                            e.Graphics.FillPath(brush, pathRegion);
                            e.Graphics.DrawPath(pen, pathRegion);
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        public static void DrawCutCircle(Graphics g, Point centerPos, int radius, int cutOutLen, Color[] cor)
        {
            RectangleF rect = new RectangleF(centerPos.X - radius, centerPos.Y - radius, radius * 2,
                radius * 2);
            //根据半径计算出正对的圆角度
            var alpha = (float)(System.Math.Asin(1f * (radius - cutOutLen) / radius) / System.Math.PI * 180);
            //抗锯齿的方式画图
            g.SmoothingMode = SmoothingMode.HighQuality;
            g.PixelOffsetMode = PixelOffsetMode.Half;
            using (var path = new GraphicsPath(FillMode.Alternate))    //首先画个弧度
            {
                // Alpha is the angle whose sine is (radius - cutOutLen) / radius, so the chord
                // lies cutOutLen above the bottom of the circle. For example, radius 10 and
                // cutOutLen 5 give alpha 30°, and the arc starts at 150° and sweeps 240° clockwise
                // over the top. CloseFigure then draws the straight chord, and cutOutLen 0 yields
                // a full circle.
                path.AddArc(rect, 180 - alpha, 180 + 2 * alpha);
                path.CloseFigure();
                // cor[0] fills the shape, and cor[1] strokes the 1-pixel border below.
                Brush brush = new SolidBrush(cor[0]);
                //填充
                g.FillPath(brush, path);
                using (var pen = new Pen(cor[0]))
                {
                    //画边框
                    g.DrawPath(new Pen(cor[1], 1), path);
                }
            }
        }
    }
}
