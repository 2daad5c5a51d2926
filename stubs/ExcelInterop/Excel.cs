// Stand-in for Microsoft.Office.Interop.Excel (the Excel host program driven through COM), which no
// registry serves and which has no COM under Mono. It keeps the workbooks in memory with ClosedXML
// and, where the callers hand the workbook to the user (Application.Visible = True), writes each one
// to a real .xlsx: a workbook opened from a file back to that file, a new one to Temp\PastaN.xlsx
// under the program's folder (Workbook.FullName tells which).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlHAlign { xlHAlignCenter = -4108, xlHAlignLeft = -4131, xlHAlignRight = -4152 }
    public enum XlVAlign { xlVAlignTop = -4160 }
    public enum XlDirection { xlDown = -4121, xlToRight = -4161 }
    public enum XlCalculation { xlCalculationAutomatic = -4105, xlCalculationManual = -4135 }

    [ProgId("Excel.Application")]
    public class Application
    {
        bool visible;
        public Workbooks Workbooks { get; } = new Workbooks();
        /// <summary>
        /// This value is stored and nothing here reads it, whereas in Excel False suppresses its
        /// prompts and alerts.
        /// </summary>
        public bool DisplayAlerts { get; set; } = true;
        /// <summary>
        /// This value is stored and ClosedXML is not told of it, whereas in Excel manual
        /// calculation stops automatic recalculation.
        /// </summary>
        public XlCalculation Calculation { get; set; } = XlCalculation.xlCalculationAutomatic;
        public bool Visible
        {
            get { return visible; }
            // Setting it to true saves every open workbook to its FullName file and creates the
            // folder first. In Excel, Visible only shows the application window and writes nothing
            // to disk.
            set { visible = value; if (value) foreach (var b in Workbooks) b.Save(); }
        }
    }

    public class Workbooks : IEnumerable<Workbook>
    {
        static int novas;
        readonly List<Workbook> books = new List<Workbook>();
        public Workbook Add()
        {
            var x = new XLWorkbook();
            x.AddWorksheet("Planilha1");
            // A new workbook already has a full path under Temp beside the program, while in Excel
            // an unsaved workbook's FullName is only its name, with no folder.
            var b = new Workbook(x, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Temp", "Pasta" + ++novas + ".xlsx"));
            books.Add(b);
            return b;
        }
        public Workbook Open(string Filename)
        {
            // Read from a copy: a workbook ClosedXML opens by its path keeps the file, and saving it back there fails.
            var b = new Workbook(new XLWorkbook(new MemoryStream(File.ReadAllBytes(Filename))), Path.GetFullPath(Filename));
            books.Add(b);
            return b;
        }
        public IEnumerator<Workbook> GetEnumerator() { return books.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return books.GetEnumerator(); }
    }

    public class Workbook
    {
        internal readonly XLWorkbook X;
        internal Workbook(XLWorkbook x, string fullName) { X = x; FullName = fullName; Worksheets = new Sheets(x); }
        public string FullName { get; }
        public string Name { get { return Path.GetFileName(FullName); } }
        public Sheets Worksheets { get; }
        public Sheets Sheets { get { return Worksheets; } }
        internal void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FullName));
            X.SaveAs(FullName);
        }
    }

    public class Sheets
    {
        readonly XLWorkbook x;
        internal Sheets(XLWorkbook x) { this.x = x; }
        public Worksheet this[object Index]
        {
            get { return new Worksheet(Index is string s ? x.Worksheet(s) : x.Worksheet(Convert.ToInt32(Index))); }
        }
    }

    public class Worksheet
    {
        internal readonly IXLWorksheet X;
        internal Worksheet(IXLWorksheet x) { X = x; }
        public string Name { get { return X.Name; } set { X.Name = value; } }
        public Range Cells { get { return new Range(this, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxCol, 0); } }
        public Range Rows { get { return new Range(this, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxCol, 1); } }
        public Range Columns { get { return new Range(this, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxCol, 2); } }
        public Range Range(object Cell1, object Cell2 = null)
        {
            var a = Cell1 as Range ?? Parse(Cell1.ToString());
            var b = Cell2 == null ? a : Cell2 as Range ?? Parse(Cell2.ToString());
            return new Range(this, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2), 0);
        }
        public void Activate() { X.SetTabActive(); }

        // An A1 reference: "$A$1", "A1:B2", "$1:$3" (whole rows), "A:C" (whole columns), or several
        // parts joined by ':' (their bounding box, as Excel takes it).
        Range Parse(string address)
        {
            int r1 = int.MaxValue, c1 = int.MaxValue, r2 = 0, c2 = 0;
            foreach (var part in address.Replace("$", "").Split(':'))
            {
                var letters = new string(part.TakeWhile(char.IsLetter).ToArray());
                var digits = part.Substring(letters.Length);
                int ca = letters == "" ? 1 : XLHelper.GetColumnNumberFromLetter(letters), cb = letters == "" ? Excel.Range.MaxCol : ca;
                int ra = digits == "" ? 1 : int.Parse(digits), rb = digits == "" ? Excel.Range.MaxRow : ra;
                r1 = Math.Min(r1, ra); c1 = Math.Min(c1, ca); r2 = Math.Max(r2, rb); c2 = Math.Max(c2, cb);
            }
            return new Range(this, r1, c1, r2, c2, 0);
        }
    }

    public class Range
    {
        internal const int MaxRow = 1048576, MaxCol = 16384;
        readonly Worksheet sheet;
        readonly int kind; // 0 cells, 1 whole rows, 2 whole columns
        internal readonly int R2, C2;
        internal Range(Worksheet sheet, int r1, int c1, int r2, int c2, int kind)
        {
            this.sheet = sheet; Row = r1; Column = c1; R2 = r2; C2 = c2; this.kind = kind;
        }
        IXLWorksheet Ws { get { return sheet.X; } }
        IXLRange X { get { return Ws.Range(Row, Column, R2, C2); } }
        IXLStyle Style
        {
            get { return kind == 2 ? Ws.Columns(Column, C2).Style : kind == 1 ? Ws.Rows(Row, R2).Style : X.Style; }
            set { if (kind == 2) Ws.Columns(Column, C2).Style = value; else if (kind == 1) Ws.Rows(Row, R2).Style = value; else X.Style = value; }
        }

        public int Row { get; }
        public int Column { get; }
        public long CountLarge { get { return kind == 2 ? C2 - Column + 1 : kind == 1 ? R2 - Row + 1 : (long)(R2 - Row + 1) * (C2 - Column + 1); } }
        public int Count { get { return (int)CountLarge; } }

        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int i = Convert.ToInt32(RowIndex) - 1;
                if (ColumnIndex != null) return Cell(Row + i, Column + Convert.ToInt32(ColumnIndex) - 1);
                if (kind == 2) return new Range(sheet, Row, Column + i, R2, Column + i, 2);
                if (kind == 1) return new Range(sheet, Row + i, Column, Row + i, C2, 1);
                int w = C2 - Column + 1;
                return Cell(Row + i / w, Column + i % w);
            }
        }
        Range Cell(int r, int c) { return new Range(sheet, r, c, r, c, 0); }

        public Range Columns { get { return new Range(sheet, Row, Column, R2, C2, 2); } }
        public Range Rows { get { return new Range(sheet, Row, Column, R2, C2, 1); } }
        public Range EntireColumn { get { return new Range(sheet, 1, Column, MaxRow, C2, 2); } }
        public Range Offset(int RowOffset = 0, int ColumnOffset = 0)
        {
            return new Range(sheet, Row + RowOffset, Column + ColumnOffset, R2 + RowOffset, C2 + ColumnOffset, kind);
        }

        // The last filled cell before an empty one going down or right, or, from an empty cell or
        // the end of a block, the next filled one (the sheet's edge when none follows).
        public Range End(XlDirection Direction)
        {
            int dr = Direction == XlDirection.xlDown ? 1 : 0, dc = 1 - dr, r = Row, c = Column;
            int lr = Ws.LastRowUsed()?.RowNumber() ?? 0, lc = Ws.LastColumnUsed()?.ColumnNumber() ?? 0;
            Func<int, int, bool> full = (y, x) => y <= lr && x <= lc && !Ws.Cell(y, x).IsEmpty();
            if (full(r, c) && full(r + dr, c + dc))
                while (full(r + dr, c + dc)) { r += dr; c += dc; }
            else
            {
                do { r += dr; c += dc; } while (!full(r, c) && (dr == 1 ? r < lr : c < lc));
                if (!full(r, c)) { if (dr == 1) r = MaxRow; else c = MaxCol; }
            }
            return Cell(r, c);
        }

        public string Address()
        {
            if (kind == 1 && Column == 1 && C2 == MaxCol) return "$" + Row + ":$" + R2;
            if (kind == 2 && Row == 1 && R2 == MaxRow) return "$" + L(Column) + ":$" + L(C2);
            var a = "$" + L(Column) + "$" + Row;
            return Row == R2 && Column == C2 ? a : a + ":$" + L(C2) + "$" + R2;
        }
        public string AddressLocal() { return Address(); }
        static string L(int c) { return XLHelper.GetColumnLetterFromNumber(c); }

        // Excel stores a value given as text the way it would take it typed in: numbers and dates
        // as such, unless the text starts with an apostrophe. An array fills the cells from the
        // top-left one; a single value goes into every cell of the range.
        public object Value
        {
            // Returns only the top-left cell's value, even for a multi-cell range, where Excel
            // returns a two-dimensional array of all the range's values.
            get { return Ws.Cell(Row, Column).Value; }
            set
            {
                // The whole array is written from the top-left cell, whatever the range's size,
                // while Excel writes only into the range's own cells.
                if (value is Array a && a.Rank == 2)
                {
                    for (int i = 0; i <= a.GetUpperBound(0); i++)
                        for (int j = 0; j <= a.GetUpperBound(1); j++) Put(Ws.Cell(Row + i, Column + j), a.GetValue(i, j));
                }
                else foreach (var cell in X.Cells()) Put(cell, value);
            }
        }
        static void Put(IXLCell cell, object v) { cell.Value = v == null || v is DBNull ? "" : v; }

        public string NumberFormat
        {
            get { return Style.NumberFormat.Format; }
            set { Style.NumberFormat.Format = value; }
        }
        public object HorizontalAlignment
        {
            get { return Style.Alignment.Horizontal; }
            set
            {
                int v = Convert.ToInt32(value);
                Style.Alignment.Horizontal = v == -4108 ? XLAlignmentHorizontalValues.Center : v == -4131 ? XLAlignmentHorizontalValues.Left
                    : v == -4152 ? XLAlignmentHorizontalValues.Right : XLAlignmentHorizontalValues.General;
            }
        }
        public object VerticalAlignment
        {
            get { return Style.Alignment.Vertical; }
            // Any code other than top becomes bottom, so centred, justified and distributed
            // alignments, which Excel would apply, are lost.
            set { Style.Alignment.Vertical = Convert.ToInt32(value) == -4160 ? XLAlignmentVerticalValues.Top : XLAlignmentVerticalValues.Bottom; }
        }
        public bool WrapText { get { return Style.Alignment.WrapText; } set { Style.Alignment.WrapText = value; } }
        public double RowHeight { get { return Ws.Row(Row).Height; } set { Ws.Rows(Row, R2).Height = value; } }
        public bool MergeCells
        {
            get { return X.IsMerged(); }
            set { if (value) X.Merge(); else X.Unmerge(); }
        }
        public Interior Interior { get { return new Interior(this); } }
        public Font Font { get { return new Font(this); } }
        public Borders Borders { get { return new Borders(this); } }

        /// <summary>
        /// Does nothing, unlike Excel, where Select makes the range the selection on the active
        /// sheet.
        /// </summary>
        public void Select() { }
        public void Clear() { Used()?.Clear(); }
        public void ClearContents() { Used()?.Clear(XLClearOptions.Contents); }
        IXLRange Used()
        {
            var u = Ws.RangeUsed();
            if (u == null) return null;
            int r1 = Math.Max(Row, u.FirstRow().RowNumber()), r2 = Math.Min(R2, u.LastRow().RowNumber());
            int c1 = Math.Max(Column, u.FirstColumn().ColumnNumber()), c2 = Math.Min(C2, u.LastColumn().ColumnNumber());
            return r1 <= r2 && c1 <= c2 ? Ws.Range(r1, c1, r2, c2) : null;
        }
        public void AutoFit()
        {
            int lc = Ws.LastColumnUsed()?.ColumnNumber() ?? 0;
            // Fits column widths only, and only up to the last used column, even when called on a
            // Rows range, where Excel would fit row heights.
            if (Math.Min(C2, lc) >= Column) Ws.Columns(Column, Math.Min(C2, lc)).AdjustToContents();
        }

        // Colours come as OLE colour numbers (ColorTranslator.ToOle) or as System.Drawing.Color.
        internal static XLColor ToXL(object v) { return XLColor.FromColor(v is Color c ? c : ColorTranslator.FromOle(Convert.ToInt32(v))); }
        /// <summary>
        /// A theme or indexed colour reads back as white here, where Excel reports the colour that
        /// is actually applied.
        /// </summary>
        internal static int ToOle(XLColor c) { return c.ColorType == XLColorType.Color ? ColorTranslator.ToOle(c.Color) : 16777215; }
        internal IXLStyle CellStyle { get { return Style; } }
    }

    public class Interior
    {
        readonly Range r;
        internal Interior(Range r) { this.r = r; }
        public object Color { get { return Range.ToOle(r.CellStyle.Fill.BackgroundColor); } set { r.CellStyle.Fill.BackgroundColor = Range.ToXL(value); } }
    }

    public class Font
    {
        readonly Range r;
        internal Font(Range r) { this.r = r; }
        public object Color { get { return Range.ToOle(r.CellStyle.Font.FontColor); } set { r.CellStyle.Font.FontColor = Range.ToXL(value); } }
    }

    public class Borders
    {
        readonly Range r;
        internal Borders(Range r) { this.r = r; }
        public object Color
        {
            get { return Range.ToOle(r.CellStyle.Border.TopBorderColor); }
            set
            {
                var b = r.CellStyle.Border;
                b.OutsideBorder = b.InsideBorder = XLBorderStyleValues.Thin;
                b.OutsideBorderColor = b.InsideBorderColor = Range.ToXL(value);
            }
        }
    }
}
