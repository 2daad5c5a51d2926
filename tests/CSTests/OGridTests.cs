/*
 * Tests two grid helpers. The first builds columns of a MeGrid.Grid from an XML file found under
 * ETL.Global.PathXML, then checks ETL.Global.Confirma. The second relabels, hides and formats the
 * columns of a grid bound to a DataTable, using the attributes of a Browse element, and then moves
 * the current cell.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml.Linq;
using Xunit;

namespace CSTests
{
    public class OGridTests
    {
        [Fact]
        public void XERowColumnsLaysOutFromDictionary()
        {
            // A unique folder name keeps concurrent runs from reading each other's GRTeste.xml.
            string dir = Path.Combine(Path.GetTempPath(), "agegr" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // PathXML is static, so this setting holds for the whole process.
            ETL.Global.PathXML = dir + "/";
            File.WriteAllText(Path.Combine(dir, "GRTeste.xml"), @"<GRTeste>
  <row Name='Codigo' Text='Código' kbtype='Int32' Width='60' TextAlign='16' ReadOnly='false' MaxLength='6' nullvalue='1'/>
  <row Name='Preco' Text='Preço' kbtype='Decimal' decimal='2' Width='80' TextAlign='64'/>
  <row Name='Ativo' Text='Ativo' kbtype='Boolean' Width='40' TextAlign='32' Visible='false'/>
</GRTeste>");
            var dg = new MeGrid.Grid { Name = "dgItens" };
            OGrid.Funcs.XERowColumns(dg, "GRTeste");
            // The folder is deleted before any assertion, so the columns must be fully built from
            // the file during the call.
            Directory.Delete(dir, true);
            Assert.True(ETL.Global.Confirma);
            Assert.Equal(new[] { "Código", "Preço", "Ativo" }, new[] { dg.Columns[0].HeaderText, dg.Columns[1].HeaderText, dg.Columns[2].HeaderText });
            Assert.False(dg.Columns["Codigo"].ReadOnly);
            // Preco has no ReadOnly attribute, so this asserts that a missing attribute yields a
            // read-only column.
            Assert.True(dg.Columns["Preco"].ReadOnly);
            Assert.Equal("N2", dg.Columns["Preco"].DefaultCellStyle.Format);
            Assert.IsType<DataGridViewCheckBoxColumn>(dg.Columns["Ativo"]);
            Assert.False(dg.Columns["Ativo"].Visible);
            XElement tag = XElement.Parse(dg.Columns["Preco"].HeaderCell.Tag.ToString());
            Assert.Equal("dgItens", (string)tag.Attribute("grid"));
            // Preco gives no nullvalue, yet the header tag reports "0", and Width is kept out of
            // the tag.
            Assert.Equal("0", (string)tag.Attribute("nullvalue"));
            Assert.Null(tag.Attribute("Width"));
        }

        [Fact]
        public void XEColumnsAndSetNextColumnWrap()
        {
            var dt = new DataTable();
            dt.Columns.Add("Codigo", typeof(int));
            dt.Columns.Add("Nome", typeof(string));
            dt.Columns.Add("Valor", typeof(decimal));
            for (int i = 0; i < 3; i++) dt.Rows.Add(i, "n" + i, i * 1.5m);
            var f = new Form();
            var dg = new MeGrid.Grid { Name = "dg", Tag = "<row/>", EnterLeave = false };
            f.Controls.Add(dg);
            // Showing the form gives the grid a handle, so binding creates columns and CurrentCell
            // can be set.
            f.Show();
            dg.DataSource = dt;
            OGrid.Funcs.XEColumns(dg, XElement.Parse("<Browse cols='Cód,Nome,Valor' width='50,0,80.2' align='16,16,64'/>"));
            Assert.Equal("Cód", dg.Columns[0].HeaderText);
            Assert.False(dg.Columns["Nome"].Visible);
            Assert.Equal("N2", dg.Columns["Valor"].DefaultCellStyle.Format);

            // Tab on the last editable column of a row goes on to the first one of the next row.
            dg.CurrentCell = dg[2, 0];
            // From column 2 of row 0 with {2, 0}, the move wraps to column 0 of row 1.
            OGrid.Funcs.SetNextColumn(dg, new[] { 2, 0 }, true);
            Assert.Equal(0, dg.CurrentCell.ColumnIndex);
            Assert.Equal(1, dg.CurrentCell.RowIndex);
            f.Close();
        }
    }
}
