// Stand-in for Microsoft.Reporting.WinForms (the ReportViewer control), which no registry serves.
// It is a renderer: this plain stand-in keeps the report's settings and data sources so that the
// calling code runs; it draws and renders nothing.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace Microsoft.Reporting.WinForms
{
    public enum ProcessingMode { Local, Remote }
    public enum DisplayMode { Normal, PrintLayout }

    public class ReportViewer : UserControl
    {
        public LocalReport LocalReport { get; } = new LocalReport();
        public ServerReport ServerReport { get; } = new ServerReport();
        public ProcessingMode ProcessingMode { get; set; }
        public bool ShowProgress { get; set; }
        public DisplayMode DisplayMode { get; private set; }
        public PrinterSettings PrinterSettings { get; set; } = new PrinterSettings();
        public void CancelRendering(int millisecondsTimeout) { }
        public void SetDisplayMode(DisplayMode mode) { DisplayMode = mode; }
        public void RefreshReport() { Invalidate(); }
    }

    public class ServerReport
    {
        public string BearerToken { get; set; }
    }

    public class LocalReport
    {
        public string ReportPath { get; set; }
        public bool EnableExternalImages { get; set; }
        public IList<ReportDataSource> DataSources { get; } = new List<ReportDataSource>();
        readonly List<ReportParameter> parameters = new List<ReportParameter>();
        public void SetParameters(ReportParameter parameter) { parameters.Add(parameter); }
        public byte[] Render(string format, string deviceInfo)
        {
            throw new NotSupportedException("Rendering " + format + " is not available in this ReportViewer stand-in.");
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
