// Stand-in for System.Windows.Forms.DataVisualization (the Chart control). The framework's chart is
// a renderer; Mono's copy of it throws NotImplementedException as soon as an area or series is
// added. This plain stand-in keeps the chart's titles, legends, areas and series with their points
// (AddXY, DataBind) and paints each series' points as bars (lines for line types) under the title.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace System.Windows.Forms.DataVisualization.Charting
{
    public enum SeriesChartType { Point, FastPoint, Bubble, Line, Spline, StepLine, FastLine, Bar, StackedBar, StackedBar100, Column, StackedColumn, StackedColumn100, Area, SplineArea, StackedArea, StackedArea100, Pie, Doughnut }
    public enum Docking { Top, Right, Bottom, Left }
    public enum LegendStyle { Column, Row, Table }
    public enum ChartDashStyle { NotSet, Dash, DashDot, DashDotDot, Dot, Solid }
    public enum MarkerStyle { None, Square, Circle, Diamond, Triangle, Cross, Star4, Star5, Star6, Star10 }
    public enum ChartHatchStyle { None }

    public class NamedCollection<T> : Collection<T> where T : ChartElement, new()
    {
        /// <summary>
        /// A name with no element gives null here, unlike the framework's named collections, whose
        /// string indexer throws an ArgumentException.
        /// </summary>
        public T this[string name] => this.FirstOrDefault(x => x.Name == name);
        /// <summary>
        /// A name already in the collection is added again here, whereas the framework rejects a
        /// duplicate name with an ArgumentException.
        /// </summary>
        public T Add(string name)
        {
            T item = new T { Name = name };
            Add(item);
            return item;
        }
    }

    public class ChartElement
    {
        public string Name { get; set; }
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
    }

    public class Title : ChartElement
    {
        public string Text { get; set; }
        public ContentAlignment Alignment { get; set; }
    }

    public class TitleCollection : NamedCollection<Title>
    {
        public new Title Add(string text)
        {
            Title t = base.Add(text);
            t.Text = text;
            return t;
        }
    }

    public class Legend : ChartElement
    {
        public Docking Docking { get; set; }
        public LegendStyle LegendStyle { get; set; }
        public bool Enabled { get; set; } = true;
    }

    public class LabelStyle
    {
        public string Format { get; set; }
        public Color ForeColor { get; set; }
        public bool Enabled { get; set; } = true;
        public bool IsStaggered { get; set; }
    }

    public class Grid
    {
        public bool Enabled { get; set; } = true;
        public ChartDashStyle LineDashStyle { get; set; }
        public Color LineColor { get; set; }
    }

    public class Axis
    {
        public string Title { get; set; }
        public Color TitleForeColor { get; set; }
        public Color LineColor { get; set; }
        public double Interval { get; set; }
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public Grid MajorGrid { get; } = new Grid();
    }

    public class ChartArea3DStyle
    {
        public bool Enable3D { get; set; }
        public int Perspective { get; set; }
        public bool IsClustered { get; set; }
    }

    public class ChartArea : ChartElement
    {
        public Color BorderColor { get; set; }
        public int BorderWidth { get; set; }
        public ChartDashStyle BorderDashStyle { get; set; }
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
        public ChartArea3DStyle Area3DStyle { get; } = new ChartArea3DStyle();
    }

    public class DataPoint
    {
        public object XValue { get; set; }
        public double[] YValues { get; set; }
        public Color Color { get; set; }
    }

    public class DataPointCollection : Collection<DataPoint>
    {
        /// <summary>
        /// Returns the new point here, whereas the framework's AddXY returns the point's index;
        /// XValue also keeps the object as given, where the framework's DataPoint.XValue is a
        /// double.
        /// </summary>
        public DataPoint AddXY(object xValue, params object[] yValue)
        {
            DataPoint p = new DataPoint { XValue = xValue, YValues = yValue.Select(Number).ToArray() };
            Add(p);
            return p;
        }

        /// <summary>
        /// One point per row of the source (a DataView, DataTable or list of rows): x and y are
        /// the fields named (or properties of the items).
        /// </summary>
        public void DataBind(IEnumerable dataSource, string xField, string yFields, string otherFields)
        {
            // otherFields is ignored here, unlike the framework's DataBind, which binds the other
            // point properties that it names.
            foreach (object item in dataSource)
            {
                PropertyDescriptorCollection props = TypeDescriptor.GetProperties(item);
                AddXY(props[xField]?.GetValue(item), yFields.Split(',').Select(y => props[y.Trim()]?.GetValue(item)).ToArray());
            }
        }

        static double Number(object v) => v == null || v is DBNull ? 0 : Convert.ToDouble(v);
    }

    public class Series : ChartElement
    {
        public Series() { }
        public Series(string name) { Name = name; }
        public SeriesChartType ChartType { get; set; } = SeriesChartType.Column;
        public string Legend { get; set; }
        public string LegendText { get; set; }
        public bool IsVisibleInLegend { get; set; } = true;
        public Color Color { get; set; }
        public string Label { get; set; }
        public string ToolTip { get; set; }
        public MarkerStyle MarkerStyle { get; set; }
        public ChartHatchStyle BackHatchStyle { get; set; }
        public DataPointCollection Points { get; } = new DataPointCollection();
    }

    public class Chart : Control
    {
        public Chart() { DoubleBuffered = true; BackColor = Color.White; }
        public TitleCollection Titles { get; } = new TitleCollection();
        public NamedCollection<Legend> Legends { get; } = new NamedCollection<Legend>();
        public NamedCollection<ChartArea> ChartAreas { get; } = new NamedCollection<ChartArea>();
        public NamedCollection<Series> Series { get; } = new NamedCollection<Series>();

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            int top = 4;
            foreach (Title t in Titles)
            {
                g.DrawString(t.Text, Font, new SolidBrush(t.ForeColor.IsEmpty ? ForeColor : t.ForeColor), 4, top);
                top += Font.Height + 2;
            }
            List<DataPoint> all = Series.SelectMany(s => s.Points).ToList();
            if (all.Count == 0)
            {
                return;
            }
            double max = Math.Max(all.Max(p => p.YValues.FirstOrDefault()), 1);
            Rectangle area = new Rectangle(30, top + 4, Width - 40, Height - top - Font.Height - 12);
            g.DrawLine(Pens.Gray, area.Left, area.Bottom, area.Right, area.Bottom);
            int n = Series.Max(s => s.Points.Count), k = 0;
            float slot = (float)area.Width / Math.Max(n, 1), bar = slot / (Series.Count + 1);
            foreach (Series s in Series)
            {
                Color c = s.Color.IsEmpty ? Color.SteelBlue : s.Color;
                PointF? last = null;
                for (int i = 0; i < s.Points.Count; i++)
                {
                    DataPoint p = s.Points[i];
                    float h = (float)(area.Height * p.YValues.FirstOrDefault() / max);
                    float x = area.Left + i * slot + k * bar + bar / 2;
                    // Only these three types are drawn as lines, and every other type, pies and
                    // areas included, is drawn as bars; legends, axis settings, labels and the 3D
                    // style are kept but not drawn, unlike the framework's chart, which renders
                    // each chart type.
                    if (s.ChartType == SeriesChartType.Line || s.ChartType == SeriesChartType.Spline || s.ChartType == SeriesChartType.FastLine)
                    {
                        PointF pt = new PointF(x + bar / 2, area.Bottom - h);
                        if (last.HasValue)
                        {
                            g.DrawLine(new Pen(c, 2), last.Value, pt);
                        }
                        last = pt;
                    }
                    else
                    {
                        g.FillRectangle(new SolidBrush(p.Color.IsEmpty ? c : p.Color), x, area.Bottom - h, bar, h);
                    }
                    if (k == 0)
                    {
                        g.DrawString(Convert.ToString(p.XValue), Font, Brushes.Black, area.Left + i * slot, area.Bottom + 2);
                    }
                }
                k++;
            }
        }
    }
}
