/*
 * Runs the DBSQL.Funcs data helpers against a live SQL Server over the shared Global.SQLConnect
 * connection, and also calls SqlClient directly where the application does. The constructor opens
 * that connection only when it is not already open. Open, ConnStr and Scalar are internal so
 * DbTranslatorTests can reuse them. Every name or key a test inserts carries the per-run suffix
 * Run, so rows left by earlier runs cannot collide. Rows inserted here are not deleted afterwards,
 * except in NPersonalPivotsSettings and the rolled-back insert.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using ETL;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// DBSQL.Funcs through System.Data.SqlClient against the SQL Server stand-in that stubs/services
    /// starts (same AGE_* settings and defaults).
    /// </summary>
    public class DbTests
    {
        /// <summary>
        /// An unset variable and an empty one are treated alike, and both fall back to d. For
        /// example, with AGE_SQL_PORT unset the port becomes "14330".
        /// </summary>
        static string Env(string n, string d) => string.IsNullOrEmpty(Environment.GetEnvironmentVariable(n)) ? d : Environment.GetEnvironmentVariable(n);
        /// <summary>
        /// A non-null pwd replaces only the password, which lets WrongPasswordIsRefused build an
        /// otherwise valid string that must fail at login.
        /// </summary>
        internal static string ConnStr(string pwd = null) =>
            $"Data Source=127.0.0.1,{Env("AGE_SQL_PORT", "14330")};Initial Catalog={Env("AGE_DB_NAME", "AGE")};User ID={Env("AGE_SQL_USER", "age")};Password={pwd ?? Env("AGE_SQL_PASSWORD", "age-local")}";
        /// <summary>
        /// Static, so it is computed once per process and shared by every test. Format "N" has no
        /// hyphens, so the first 10 characters are hex digits.
        /// </summary>
        static readonly string Run = Guid.NewGuid().ToString("N").Substring(0, 10);

        /// <summary>
        /// xUnit creates a new instance for each test, so this check runs before every test.
        /// </summary>
        public DbTests() => Open();
        /// <summary>
        /// A false return from SQLConn fails the test right here, before any query runs.
        /// </summary>
        internal static void Open() { if (Global.SQLConnect.State != ConnectionState.Open) Assert.True(DBSQL.Funcs.SQLConn(ConnStr())); }

        /// <summary>
        /// Runs with no transaction and returns the first column of the first row, or null when the
        /// batch returns no rows. Tests also use it for INSERT and DELETE statements and ignore the
        /// result.
        /// </summary>
        internal static object Scalar(string sql, params SqlParameter[] ps)
        {
            using (var c = new SqlCommand(sql, Global.SQLConnect)) { c.Parameters.AddRange(ps); return c.ExecuteScalar(); }
        }

        /// <summary>
        /// The Tag XML gives the kbtype and nullvalue that CtrlsParameters reads when it turns the
        /// Text into a parameter value.
        /// </summary>
        static TextBox Box(string name, string kbtype, string text) => new TextBox { Name = name, Text = text, Tag = $"<c kbtype='{kbtype}' nullvalue='1'/>" };

        // The batch Familia.vb InsertForm sends, with the insert built from the controls by CtrlsParameters.
        static object InsertFamilia(string nome, SqlTransaction tr)
        {
            // Each control's Name is used three times: as the column name, as the parameter name,
            // and as the key CtrlsParameters fills.
            var ctrls = new Control[] { Box("Familia", "String", nome), Box("UserCad", "Int32", "7"), Box("Cadastrado", "DateTime", "2024-01-15 10:20:30") };
            var pars = new List<SqlParameter>();
            DBSQL.Funcs.CtrlsParameters(ctrls, pars, false);
            // The statements are separated only by \r, with no semicolons. Which branch runs shows
            // in the return type: a new row gives SCOPE_IDENTITY as a decimal, while an existing
            // name gives a string such as "nº 42". With these controls the insert reads Insert
            // Into Familia(Familia,UserCad,Cadastrado) Values(@Familia,@UserCad,@Cadastrado).
            string sql = "Declare @ret as Decimal;\r" +
                "Select @ret=FamiliaNr From Familia Where Familia=@Familia \r" +
                "if @ret Is null begin \r" +
                "Insert Into Familia(" + string.Join(",", ctrls.Select(c => c.Name)) + ") Values(" + string.Join(",", ctrls.Select(c => "@" + c.Name)) + ")\r" +
                "  SELECT SCOPE_IDENTITY() ret end \r" +
                " else Select Concat('nº ',@ret) ret ";
            // tr may be null, and then the batch commits on its own.
            using (var c = new SqlCommand(sql, Global.SQLConnect, tr)) { c.Parameters.AddRange(pars.ToArray()); return c.ExecuteScalar(); }
        }

        [Fact]
        public void InsertBatchCommitsThenReportsTheDuplicate()
        {
            object id;
            // The commit must come before the second call, which runs outside any transaction and
            // has to see the row.
            using (var tr = Global.SQLConnect.BeginTransaction()) { id = InsertFamilia("F" + Run, tr); tr.Commit(); }
            Assert.IsType<decimal>(id);
            // The same name now takes the else branch. For id 42 the batch returns "nº 42", the
            // same text the C# concatenation gives.
            Assert.Equal("nº " + id, InsertFamilia("F" + Run, null));
            var dt = DBSQL.Funcs.DTReturn(new List<SqlParameter> { new SqlParameter("@n", id) }, "Select Familia, UserCad, Cadastrado From Familia Where FamiliaNr=@n");
            // UserCad comes back as the int 7 and Cadastrado as a DateTime, so the text in the
            // boxes was converted according to kbtype.
            Assert.Equal(new object[] { "F" + Run, 7, new DateTime(2024, 1, 15, 10, 20, 30) }, dt.Rows[0].ItemArray);
        }

        [Fact]
        public void RolledBackInsertLeavesNoRow()
        {
            using (var tr = Global.SQLConnect.BeginTransaction()) { Assert.IsType<decimal>(InsertFamilia("R" + Run, tr)); tr.Rollback(); }
            // Scalar returns null because no row has that name after the rollback.
            Assert.Null(Scalar("Select FamiliaNr From Familia Where Familia=@F", new SqlParameter("@F", "R" + Run)));
        }

        [Fact]
        public void DeleteRowChecksFirstAndFailsOnNoRow()
        {
            var id = InsertFamilia("D" + Run, null);
            // A local function, so each DeleteRow call gets fresh parameters. An SqlParameter
            // already added to one command's collection cannot be added to another.
            List<SqlParameter> Pars() => new List<SqlParameter> { new SqlParameter("@FamiliaNr", id) };
            const string del = "Delete From Familia Where FamiliaNr=@FamiliaNr";
            var uso = new ArrayList { "Select Top 1 Concat('Codigo ',FamiliaNr,', em uso') ret From Familia Where FamiliaNr=@FamiliaNr" };
            // The check query returns a text, and that text comes back as the first item. The row
            // must still exist, because the next call is expected to delete it.
            Assert.Equal(($"Codigo {id}, em uso", ""), DBSQL.Funcs.DeleteRow(uso, del, Pars()));
            // A check that returns no rows lets the delete run, and the result is ("", "").
            Assert.Equal(("", ""), DBSQL.Funcs.DeleteRow(new ArrayList { "Select Familia From Familia Where 1=0" }, del, Pars()));
            // The previous call already removed the row. With no checks, the delete finds nothing
            // and the failure text comes back.
            Assert.Equal(("Não foi possível excluir.", ""), DBSQL.Funcs.DeleteRow(new ArrayList(), del, Pars()));
        }

        [Fact]
        public void GetQueryReturnsStoredSelectsOnly()
        {
            // Two stored queries share one Consulta: number 1 is a select and number 2 is a
            // delete.
            Scalar("Insert FormQuery (Consulta,Numero,Query,Componentes) Values (@C,'1','Select 1 X','c1'),(@C,'2','delete from Familia','')", new SqlParameter("@C", "Q" + Run));
            // Three strings come back: the query, its Componentes and an empty third item.
            Assert.Equal(new[] { "Select 1 X", "c1", "" }, DBSQL.Funcs.GetQuery("DbTests", "Q" + Run, "1"));
            // The stored delete is not returned: all three strings are empty.
            Assert.Equal(new[] { "", "", "" }, DBSQL.Funcs.GetQuery("DbTests", "Q" + Run, "2"));
        }

        [Fact]
        public void EmptyResultStillHasTypedColumns()
        {
            // A null parameter list is accepted. The column types come from the result schema even
            // though no row is returned.
            var dt = DBSQL.Funcs.DTReturn(null, "Select FamiliaNr, Familia, Cadastrado From Familia Where 1=0");
            Assert.Equal(new[] { typeof(int), typeof(string), typeof(DateTime) }, dt.Columns.Cast<DataColumn>().Select(c => c.DataType));
        }

        [Fact]
        public void BulkCopyInsertsRows()
        {
            var dt = new DataTable();
            // Familia has no type given, so it defaults to string. The null added for Cadastrado
            // becomes DBNull in the row.
            dt.Columns.Add("Familia"); dt.Columns.Add("Cadastrado", typeof(DateTime));
            dt.Rows.Add("B1" + Run, DateTime.Today); dt.Rows.Add("B2" + Run, null);
            using (var bc = new SqlBulkCopy(Global.SQLConnect) { DestinationTableName = "Familia" })
            {
                // Mapping by name stops SqlBulkCopy from matching by position, which would push
                // Familia into the table's first column.
                foreach (DataColumn c in dt.Columns) bc.ColumnMappings.Add(c.ColumnName, c.ColumnName);
                bc.WriteToServer(dt);
            }
            // The underscore in Like matches any single character, so "B_"+Run finds both B1 and
            // B2.
            Assert.Equal(2, Convert.ToInt32(Scalar("Select Count(*) From Familia Where Familia Like @F", new SqlParameter("@F", "B_" + Run))));
        }

        [Fact]
        public void CountersHandOutNumbers()
        {
            // The counter starts at 10 with Serie 3.
            Scalar("Insert Into Contadores (PVendaNr, Serie, Doc, Contador) Values (1, 3, @D, 10)", new SqlParameter("@D", "C" + Run));
            // As AUTIOSQL.Contadores calls the stored procedure.
            using (var cmd = new SqlCommand("spContadores", Global.SQLConnect) { CommandType = CommandType.StoredProcedure })
            {
                cmd.Parameters.Add("@pPVendaNr", SqlDbType.Float).Value = 1.0;
                cmd.Parameters.Add("@pDoc", SqlDbType.NVarChar).Value = "C" + Run;
                cmd.Parameters.Add("@pSerie", SqlDbType.SmallInt).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@pContador", SqlDbType.Float).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@pContar", SqlDbType.SmallInt).Value = 1;
                // With @pContar 1, the procedure gives back the current 10 and the Serie, and
                // moves the stored counter on to 11.
                cmd.ExecuteNonQuery();
                Assert.Equal((short)3, cmd.Parameters["@pSerie"].Value);
                Assert.Equal(10.0, cmd.Parameters["@pContador"].Value);
            }
            var pars = new List<SqlParameter>();
            // Names and values are parallel arrays. The 0 given for @Contador is replaced by the
            // counter value when the batch runs.
            string sql = DBSQL.Funcs.CreateParamContadores(new[] { "@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador" }, new object[] { 1, 3, "C" + Run, 1, 0 }, pars);
            using (var cmd = new SqlCommand(sql, Global.SQLConnect)) { cmd.Parameters.AddRange(pars.ToArray()); cmd.ExecuteNonQuery(); }
            // The second path returns 11, the value the procedure left, as an int.
            Assert.Equal(11, pars.Single(p => p.ParameterName == "@Contador").Value);
            // That second path moved the stored counter on again, to 12, which the decimal column
            // returns as 12m.
            Assert.Equal(12m, Scalar("Select Contador From Contadores Where Doc=@D", new SqlParameter("@D", "C" + Run)));
        }

        [Fact]
        public void NPersonalPivotsSettings()
        {
            // A random PersonalNr in 100000–899999 keeps this run's two rows apart from others.
            int a = new Random().Next(100000, 900000);
            Scalar($"Insert Into Personal (PersonalNr, PVendaNr, Personalizacao) Values ({a}, 0, 'x'), ({a + 1}, 0, 'y')");
            // The assertion expects one row: a leading 1, then one column per number, in the order
            // given.
            var row = DBSQL.Funcs.NPersonal(new[] { a.ToString(), (a + 1).ToString() });
            // The rows are deleted before the assertion, so a failed check does not leave them
            // behind.
            Scalar($"Delete From Personal Where PersonalNr In ({a}, {a + 1})");
            Assert.Equal(new object[] { 1, "x", "y" }, row.ItemArray);
        }

        [Fact]
        public void WrongPasswordIsRefused()
        {
            // A separate connection, so the shared Global.SQLConnect is left open and unchanged.
            using (var c = new SqlConnection(ConnStr("wrong")))
                Assert.Contains("Login failed", Assert.Throws<SqlException>(() => c.Open()).Message);
        }
    }
}
