/*
 * Builds a WinForms screen from the XML dictionary Tela.xml in a fresh temp folder and checks what
 * OForm and ETL do with it. Tested areas are control creation, handler calls, text formatting and
 * validation, DataRow binding, the browse picker and the dictionary viewer. The constructor must
 * write the file and set Global.PathXML before Build calls XESeletor, and Dispose removes the
 * folder. Tela's handlers are named in the dictionary or in a Browse tag and record each call in
 * Calls, so the tests can see which ran and with what.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Xunit;

namespace CSTests
{
    /// <summary>A screen with the handlers its dictionary names.</summary>
    public class Tela : Form
    {
        /// <summary>
        /// Handler calls in order, each as "Name:detail".
        /// </summary>
        public List<string> Calls = new List<string>();
        public Tela() { Name = "Tela"; }
        /// <summary>
        /// None of the handlers is called directly by a test. Each is reached only through its name
        /// in the dictionary or in a Browse tag.
        /// </summary>
        private bool Gravar(Galdenix.Button sender) { Calls.Add("Gravar:" + sender.Name); return true; }
        /// <summary>
        /// Returns false for "0,00", the formatted form of 0, so TextValidatingRules expects "0" to
        /// be refused.
        /// </summary>
        private bool PosQtde(TextBox sender) { Calls.Add("PosQtde:" + sender.Text); return sender.Text != "0,00"; }
        /// <summary>
        /// Returns false. With callfound='Escolhe', the expected result is that no row is picked
        /// and choice is "false".
        /// </summary>
        private bool Escolhe(Control sender, DataGridViewRow dgr) { Calls.Add("Escolhe:" + dgr.Cells["UF"].Value); return false; }
    }

    public class OFormTests : IDisposable
    {
        /// <summary>
        /// A new folder for each test instance, so tests never share a dictionary file.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "agexml" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// ProgramadorShowsDictionary compares the shown text with this string exactly, so the file
        /// must be written from it unchanged.
        /// </summary>
        const string Dicionario = @"<Tela>
  <row Name='Header' type='panel' Location='0, 0' Size='300, 40' BackColor='#336699'>
    <row Name='Titulo' type='fraglabel' Text='Família' MovParent='1'/>
    <row Name='GradeIns' type='fragbutton' Text='OK' OnClick='Gravar' TipLabel='Gravar' GoFocus='Qtde' insert='x'>
      <Box TextAlign='MiddleCenter'/>
      <Get query='q' number='1'/>
    </row>
  </row>
  <row Name='Qtde' type='textbox' Location='10, 50' MaxLength='12' kbtype='Decimal' decimal='2' nullvalue='1' relation='.q.' callfunction='PosQtde'/>
  <row Name='Total' type='label' Text='9' relation='.q.t.' kbtype='Decimal' nullvalue='1'/>
  <row Name='Ativo' type='fragcheck' Enabled='false' kbtype='Boolean'/>
  <row Name='dgdados' type='grid' Location='10, 80' notify='.x.'/>
</Tela>";

        public OFormTests()
        {
            Directory.CreateDirectory(dir);
            ETL.Global.PathXML = dir + "/";
            Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
            File.WriteAllText(Path.Combine(dir, "Tela.xml"), Dicionario);
        }

        public void Dispose() => Directory.Delete(dir, true);

        static Tela Build()
        {
            var f = new Tela();
            // XESeletor returns true when it finds and builds the dictionary named "Tela".
            Assert.True(OForm.Funcs.XESeletor(f.Controls, "Tela"));
            return f;
        }

        /// <summary>
        /// Control.OnClick is protected, so reflection raises the click on a plain Label.
        /// </summary>
        static void Click(Control c) => typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { EventArgs.Empty });

        [Fact]
        public void XESeletorBuildsScreenAndButtonCallsForm()
        {
            Tela f = Build();
            f.Show();
            var header = Assert.IsType<Panel>(f.Controls["Header"]);
            Assert.Equal(System.Drawing.ColorTranslator.FromHtml("#336699"), header.BackColor);
            // The built panel's Tag keeps no child elements.
            Assert.Empty(XElement.Parse(header.Tag.ToString()).Elements());
            Assert.IsType<Galdenix.Label>(header.Controls["Titulo"]);
            var btn = Assert.IsType<Galdenix.Button>(header.Controls["GradeIns"]);
            Assert.Equal("OK", btn.Text);
            Assert.Equal("Gravar", btn.TipLabel);
            // The Box element's TextAlign lands on the inner BoxLabel, and Box is then removed
            // from the button's Tag, while Get stays.
            Assert.Equal(System.Drawing.ContentAlignment.MiddleCenter, ((Label)btn.Controls["BoxLabel"]).TextAlign);
            XElement bt = XElement.Parse(btn.Tag.ToString());
            Assert.NotNull(bt.Element("Get"));
            Assert.Null(bt.Element("Box"));
            var qtde = Assert.IsType<TextBox>(f.Controls["Qtde"]);
            Assert.Equal(12, qtde.MaxLength);
            // decimal='2' shows up as the format attribute N2.
            Assert.Equal("N2", OForm.XETag.Attribute(qtde, "format"));
            // Enabled='false' is stored in the tag as attribute e.
            Assert.Equal("false", OForm.XETag.Attribute(f.Controls["Ativo"], "e"));
            // A negative Radius paints a circle of that radius in the middle of the box.
            var ativo = (Galdenix.Check)f.Controls["Ativo"];
            ativo.BoxColor = ativo.BorderColor = ativo.BorderFocus = System.Drawing.Color.Red;
            ativo.Radius = -8;
            using (var bmp = new System.Drawing.Bitmap(ativo.Width, ativo.Height))
            {
                ativo.DrawToBitmap(bmp, ativo.ClientRectangle);
                // The center pixel must take the box colour.
                Assert.Equal(System.Drawing.Color.Red.ToArgb(), bmp.GetPixel(ativo.Width / 2, ativo.Height / 2).ToArgb());
            }
            Assert.IsType<MeGrid.Grid>(f.Controls["dgdados"]);

            // Clicking the inner label runs Gravar with the button's own name, and then GoFocus
            // moves focus to Qtde.
            Click(btn.Controls["BoxLabel"]);
            Assert.Equal(new[] { "Gravar:GradeIns" }, f.Calls);
            Assert.Same(qtde, f.ActiveControl);
            f.Close();
        }

        [Fact]
        public void XESeletorWithoutDictionaryIsFalse()
        {
            // Closes every open form after 300 ms, so nothing XESeletor shows for a missing
            // dictionary can hold the test.
            var t = new System.Windows.Forms.Timer { Interval = 300 };
            t.Tick += (s, e) => { foreach (Form m in Application.OpenForms.Cast<Form>().ToList()) m.Close(); };
            t.Start();
            Assert.False(OForm.Funcs.XESeletor(new Tela().Controls, "NaoExiste"));
            t.Stop();
        }

        [Fact]
        public void TextValidatingRules()
        {
            Tela f = Build();
            Control qtde = f.Controls["Qtde"];
            // Entering the box first matches what the user does before typing.
            OForm.Funcs.TextEnter(qtde, EventArgs.Empty);
            // Follows the WinForms order: Validated runs only when Validating did not cancel.
            Func<string, bool> valida = text =>
            {
                qtde.Text = text;
                var e = new CancelEventArgs();
                OForm.Funcs.TextValidating(qtde, e);
                if (!e.Cancel) OForm.Funcs.TextValidated(qtde, EventArgs.Empty);
                return !e.Cancel;
            };
            Assert.True(valida("1234,5"));
            // "1234,5" is formatted to N2 with grouping.
            Assert.Equal("1.234,50", qtde.Text);
            OForm.Funcs.TextEnter(qtde, EventArgs.Empty);
            // Entering removes the grouping again so the value can be edited.
            Assert.Equal("1234,50", qtde.Text);
            Assert.True(valida(qtde.Text));
            Assert.Equal("1.234,50", qtde.Text);
            // Qtde was validated twice, but only one PosQtde call is recorded, with the formatted
            // text.
            Assert.Equal(new[] { "PosQtde:1.234,50" }, f.Calls);
            Assert.False(valida("abc"));
            Assert.False(valida("0"));
            // Empty text is accepted (nullvalue='1'), and Total, which started as "9", ends up
            // empty.
            Assert.True(valida(""));
            Assert.Equal("", f.Controls["Total"].Text);

            qtde.Text = "5";
            Assert.True(OForm.Funcs.VDActiveControl(qtde));
            // The tag attribute keeps the formatted pt-BR text "5,00", while DBNumber gives "5.00"
            // with a dot.
            Assert.Equal("5,00", OForm.XETag.Attribute(qtde, "tag"));
            Assert.Equal("5.00", OForm.Funcs.DBNumber(qtde));
        }

        [Fact]
        public void DataRowToControlsAndBack()
        {
            Tela f = Build();
            var dt = new DataTable();
            dt.Columns.Add("Qtde", typeof(decimal));
            dt.Columns.Add("Ativo", typeof(bool));
            dt.Rows.Add(1234.5m, true);
            // Columns are matched to controls by name, and the bool sets the Check.
            OForm.Funcs.DRControls(dt.Rows[0], f);
            Assert.Equal("1.234,50", f.Controls["Qtde"].Text);
            Assert.True(((Galdenix.Check)f.Controls["Ativo"]).Checked);
            f.Controls["Qtde"].Text = "2,25";
            // The edited pt-BR text "2,25" is read back into the decimal column.
            OForm.Funcs.OfControlsDR(f.Controls.OfType<Control>(), dt.Rows[0]);
            Assert.Equal(2.25m, dt.Rows[0]["Qtde"]);
        }

        [Theory]
        [InlineData("", "RJ", "Rio", "true")]
        [InlineData("Escolhe", "", "", "false")]
        public void ETLBrowsePicksRow(string callfound, string uf, string nome, string choice)
        {
            var f = new Tela();
            var tb = new TextBox { Name = "UF", Tag = $"<row kbtype='String' nullvalue='1'><Browse cols='UF,Nome' width='40,120' align='16,16' callfound='{callfound}'/></row>" };
            f.Controls.Add(tb);
            f.Controls.Add(new Label { Name = "Nome" });
            f.Show();
            var dt = new DataTable();
            dt.Columns.Add("UF");
            dt.Columns.Add("Nome");
            dt.Rows.Add("SP", "São Paulo");
            dt.Rows.Add("RJ", "Rio");
            var bw = new ETL.ETLBrowse { ShowInTaskbar = false };
            bw.Shown += (s, e) =>
            {
                var g = (DataGridView)bw.Controls["fgBrowse"];
                // The pick is made from Shown, once the grid exists. The code selects row 1 (RJ)
                // and sends Enter through ProcessCmdKey.
                g.CurrentCell = g[0, 1];
                var msg = new Message();
                g.GetType().GetMethod("ProcessCmdKey", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(g, new object[] { msg, Keys.Enter });
            };
            // The GridStyle XML must reach the browse grid, which is why SelectionBackColor is
            // checked as Navy.
            bw.ShowBrowse(tb, XElement.Parse("<GridStyle Name='GridStyle' Visible='false'><Grid GridColor='Red'><DefaultCellStyle SelectionBackColor='Navy'/></Grid></GridStyle>"), dt);
            var fg = (DataGridView)bw.Controls["fgBrowse"];
            Assert.Equal(System.Drawing.Color.Navy, fg.DefaultCellStyle.SelectionBackColor);
            Assert.Equal(uf, tb.Text);
            Assert.Equal(nome, f.Controls["Nome"].Text);
            // choice is written both to the box's Browse element and to the form's Tag.
            Assert.Equal(choice, (string)XElement.Parse(tb.Tag.ToString()).Element("Browse").Attribute("choice"));
            Assert.Equal(callfound == "" ? 0 : 1, f.Calls.Count);
            Assert.Equal(choice, (string)XElement.Parse(f.Tag.ToString()).Attribute("choice"));
            f.Close();
        }

        [Fact]
        public void ProgramadorShowsDictionary()
        {
            ETL.Global.keyUserNr = -1000;
            // "Tela,Tela," names the dictionary, and the form holding DDE is then expected to show
            // the file's text unchanged.
            ETL.Programador.DDE.Text = "Tela,Tela,";
            ETL.Global.keyUserNr = 0;
            Form p = ETL.Programador.DDE.FindForm();
            Assert.True(p.Visible);
            Assert.Equal(Dicionario, p.Controls["Dicionario"].Text);
            p.Close();
        }
    }
}
