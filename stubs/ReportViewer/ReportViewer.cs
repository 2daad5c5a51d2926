// Stand-in for Microsoft.Reporting.WinForms (the ReportViewer control), which no registry serves.
// It is a renderer, so this plain stand-in does not lay out the report file: the viewer shows the
// rows of the report's data sources under the report's title (its file name), and
// LocalReport.Render gives a plain PDF of the same lines for the code that saves or mails it.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace Microsoft.Reporting.WinForms
{
    public enum ProcessingMode { Local, Remote }
    public enum DisplayMode { Normal, PrintLayout }

    public class ReportViewer : UserControl
    {
        public LocalReport LocalReport { get; } = new LocalReport();
        public ServerReport ServerReport { get; } = new ServerReport();
        /// <summary>
        /// This value is stored only: RefreshReport and Render always use LocalReport, so Remote
        /// mode shows no server report as the real control would.
        /// </summary>
        public ProcessingMode ProcessingMode { get; set; }
        public bool ShowProgress { get; set; }
        public DisplayMode DisplayMode { get; private set; }
        public PrinterSettings PrinterSettings { get; set; } = new PrinterSettings();
        /// <summary>
        /// Does nothing, since no rendering runs in the background here.
        /// </summary>
        public void CancelRendering(int millisecondsTimeout) { }
        /// <summary>
        /// The mode is stored only, and the viewer looks the same in PrintLayout, where the real
        /// control shows a print preview.
        /// </summary>
        public void SetDisplayMode(DisplayMode mode) { DisplayMode = mode; }

        /// <summary>
        /// Shows the title and, for each data source, its name and its rows in a grid.
        /// </summary>
        public void RefreshReport()
        {
            Controls.Clear();
            AutoScroll = true;
            var parts = new List<Control> { new Label { Name = "Titulo", Text = LocalReport.Title, Dock = DockStyle.Top, Height = 28, Font = new Font(Font.FontFamily, 12f, FontStyle.Bold) } };
            foreach (ReportDataSource ds in LocalReport.DataSources)
            {
                DataTable dt = LocalReport.Table(ds);
                var grid = new DataGridView { Name = ds.Name, Dock = DockStyle.Top, ReadOnly = true, AllowUserToAddRows = false, RowHeadersVisible = false, DataSource = dt };
                grid.Height = grid.ColumnHeadersHeight + (dt.Rows.Count + 1) * grid.RowTemplate.Height;
                parts.Add(new Label { Text = ds.Name, Dock = DockStyle.Top, Height = 22 });
                parts.Add(grid);
            }
            parts.Reverse();
            Controls.AddRange(parts.ToArray());
        }
    }

    public class ServerReport
    {
        public string BearerToken { get; set; }
    }

    public class LocalReport
    {
        public string ReportPath { get; set; }
        /// <summary>
        /// This flag is ignored, and nothing here loads images.
        /// </summary>
        public bool EnableExternalImages { get; set; }
        public IList<ReportDataSource> DataSources { get; } = new List<ReportDataSource>();
        readonly List<ReportParameter> parameters = new List<ReportParameter>();
        /// <summary>
        /// Each call appends, so setting the same name twice keeps both values, where the real
        /// LocalReport replaces the earlier value. Only a Caption parameter is used, for the title.
        /// </summary>
        public void SetParameters(ReportParameter parameter) { parameters.Add(parameter); }

        /// <summary>
        /// The report file's name, and its Caption parameter when one was set.
        /// </summary>
        internal string Title => string.Join(" - ", new[] { Path.GetFileNameWithoutExtension(ReportPath ?? "") }
            .Concat(parameters.Where(p => p.Name == "Caption").SelectMany(p => p.Values)).Where(s => !string.IsNullOrEmpty(s)));

        internal DataTable Table(ReportDataSource ds) => ds.Value as DataTable ?? (ds.Value as DataView)?.ToTable() ?? new DataTable();

        /// <summary>
        /// "PDF": a plain PDF of the title and of each data source's columns and rows, one line
        /// each. Other formats are not available.
        /// </summary>
        public byte[] Render(string format, string deviceInfo)
        {
            if (!string.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase))
            {
                throw new NotSupportedException("Rendering " + format + " is not available in this ReportViewer stand-in.");
            }
            var lines = new List<string> { Title, "" };
            foreach (ReportDataSource ds in DataSources)
            {
                DataTable dt = Table(ds);
                lines.Add(ds.Name);
                lines.Add(string.Join(" | ", dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
                lines.AddRange(dt.Rows.Cast<DataRow>().Select(r => string.Join(" | ", r.ItemArray.Select(v => Convert.ToString(v)))));
                lines.Add("");
            }
            return Pdf(lines);
        }

        /// <summary>
        /// A4 pages of 60 lines in 9pt Courier, Latin-1 text.
        /// </summary>
        static byte[] Pdf(List<string> lines)
        {
            var pages = Enumerable.Range(0, Math.Max(1, (lines.Count + 59) / 60)).Select(i => lines.Skip(i * 60).Take(60).ToList()).ToList();
            var objs = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>" };
            var kids = new List<string>();
            foreach (List<string> page in pages)
            {
                var text = new StringBuilder("BT /F1 9 Tf 40 800 Td 12 TL\n");
                foreach (string l in page)
                {
                    text.Append('(').Append(l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") '\n");
                }
                text.Append("ET");
                objs.Add("<< /Length " + Encoding.GetEncoding(28591).GetByteCount(text.ToString()) + " >>\nstream\n" + text + "\nendstream");
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (objs.Count) + " 0 R >>");
                kids.Add(objs.Count + " 0 R");
            }
            objs[1] = "<< /Type /Pages /Kids [" + string.Join(" ", kids) + "] /Count " + kids.Count + " >>";
            Encoding latin1 = Encoding.GetEncoding(28591);
            var ms = new MemoryStream();
            var offsets = new List<long>();
            void Write(string s) { byte[] b = latin1.GetBytes(s); ms.Write(b, 0, b.Length); }
            Write("%PDF-1.4\n");
            for (int i = 0; i < objs.Count; i++)
            {
                offsets.Add(ms.Position);
                Write((i + 1) + " 0 obj\n" + objs[i] + "\nendobj\n");
            }
            long xref = ms.Position;
            Write("xref\n0 " + (objs.Count + 1) + "\n0000000000 65535 f \n" + string.Concat(offsets.Select(o => o.ToString("0000000000") + " 00000 n \n")));
            Write("trailer\n<< /Size " + (objs.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            return ms.ToArray();
        }
    }

    public class ReportDataSource
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class ReportParameter
    {
        public ReportParameter(string name, string value) { Name = name; Values.Add(value); }
        public string Name { get; set; }
        public List<string> Values { get; } = new List<string>();
    }

    public class ReportPrintEventArgs : CancelEventArgs
    {
        public PrinterSettings PrinterSettings { get; set; }
    }
}
