/*
 * Tests the ODocs.Funcs document-number checks with pairs that differ in a check digit or a
 * non-digit. It also tests how CtrlsParameters turns the Text and Check state of tagged controls
 * into parameter values under the pt-BR culture, and what DoisPontosToParameters gives for a
 * :Name: clause.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace CSTests
{
    public class DocsTests
    {
        [Theory]
        [InlineData("CPF", "529.982.247-25", true)]
        [InlineData("CPF", "529.982.247-24", false)]
        [InlineData("CPF", "529.982.24a-25", false)]
        [InlineData("CNPJ", "11.222.333/0001-81", true)]
        [InlineData("CNPJ", "11.222.333/0001-82", false)]
        [InlineData("CNPJ", "11.222.33a/0001-81", false)]
        [InlineData("SP", "110.042.490.114", true)]
        [InlineData("SP", "110.042.490.115", false)]
        public void DocumentChecks(string kind, string doc, bool valid)
        {
            // "CPF" and "CNPJ" pick their own checks. Any other kind goes to IsIE as the first
            // argument, with "SP" here.
            bool r = kind == "CPF" ? ODocs.Funcs.IsCpf(doc) : kind == "CNPJ" ? ODocs.Funcs.IsCnpj(doc) : ODocs.Funcs.IsIE(kind, doc);
            Assert.Equal(valid, r);
        }

        [Fact]
        public void CtrlsParametersFromTags()
        {
            // Under pt-BR, "1.234,50" uses a dot for grouping and a comma for decimals, which
            // gives 1234.50m.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
            var ctrls = new List<Control>
            {
                new TextBox { Name = "Valor", Text = "1.234,50", Tag = "<row kbtype='Decimal' format='N2' unformat='.' nullvalue='1'/>" },
                new Label { Name = "Codigo", Text = "7", Tag = "<row kbtype='Int32' nullvalue='0'/>" },
                new Galdenix.Check { Name = "Ativo", Checked = true, Tag = "<row type='fragcheck' kbtype='Boolean'/>" },
                new TextBox { Name = "Obs", Tag = "<row kbtype='String' nullvalue='0'/>" },
                new TextBox { Name = "Qtde", Tag = "<row kbtype='Int32' nullvalue='0'/>" },
                new TextBox { Name = "Nr", Tag = "<row kbtype='Int32' nullvalue='1' defvalue='3'/>" },
            };
            // @Valor is already in the list, yet the count stays 6 and pars[0] carries the new
            // value. The existing entry is updated rather than duplicated.
            var pars = new List<SqlParameter> { new SqlParameter("@Valor", 0) };
            DBSQL.Funcs.CtrlsParameters(ctrls, pars);
            Assert.Equal(6, pars.Count);
            Assert.Equal(1234.50m, pars[0].Value);
            Assert.Equal(7, pars[1].Value);
            Assert.Equal(true, pars[2].Value);
            // The assertions expect empty text to give "" for the String with nullvalue 0. They
            // expect DBNull for the Int32 with nullvalue 0, and defvalue 3 for the Int32 with
            // nullvalue 1.
            Assert.Equal("", pars[3].Value);
            Assert.Equal(DBNull.Value, pars[4].Value);
            Assert.Equal(3, pars[5].Value);
            // Each :A: becomes @A, and the trailing _% is dropped.
            Assert.Equal("Where A=@A And B=@B", DBSQL.Funcs.DoisPontosToParameters("Where A=:A: And B=:B:_%"));
        }
    }
}
