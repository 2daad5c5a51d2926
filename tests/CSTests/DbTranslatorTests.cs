/*
 * Runs hand-written T-SQL through the shared connection and checks that values, types and errors
 * come back as SQL Server produces them. Table loads a whole result set into a DataTable, and
 * Scalar hands off to DbTests.Scalar.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using ETL;
using Xunit;

namespace CSTests
{
    /// <summary>T-SQL the code writes, run through the SQL Server stand-in: results as SQL Server gives them.</summary>
    public class DbTranslatorTests
    {
        /// <summary>
        /// Uses the same open-if-needed step as DbTests.
        /// </summary>
        public DbTranslatorTests() => DbTests.Open();
        static object Scalar(string sql, params SqlParameter[] ps) => DbTests.Scalar(sql, ps);

        static DataTable Table(string sql)
        {
            var dt = new DataTable();
            using (var c = new SqlCommand(sql, Global.SQLConnect)) using (var r = c.ExecuteReader()) dt.Load(r);
            return dt;
        }

        [Fact]
        public void ExpressionsKeepTSqlMeaning()
        {
            // Expected values: CONCAT drops the NULL, but + with NULL gives NULL (DBNull).
            // DATEDIFF(d) counts the midnights crossed, so about 24 hours here gives 2. CAST of 5
            // to BIT gives true in a bool column. FORMAT pads 7 to "007".
            var dt = Table("SELECT CONCAT('nº ', NULL, 12) a, 'P.V. ' + convert(varchar(10), 5) b, 'x' + NULL c, " +
                "DATEDIFF(d, '20240101 23:59:59', '20240103 00:00:00') d, CAST(5 AS BIT) e, FORMAT(7, '000') f, IIF(ISNULL(NULL, 1) = 1, 'y', 'n') g");
            Assert.Equal(new object[] { "nº 12", "P.V. 5", DBNull.Value, 2, true, "007", "y" }, dt.Rows[0].ItemArray);
            Assert.Equal(typeof(bool), dt.Columns["e"].DataType);
        }

        [Fact]
        public void BatchesSplitWithoutSemicolons()
        {
            // Trace: the ordering gives @t the value 'b'. Since 2 > 1, the IF branch appends the
            // first of 'c' and 'd' in ascending order, so the one row holds "bc".
            var dt = Table("DECLARE @n int = 2 DECLARE @t nvarchar(10)\r\nSELECT TOP 1 @t = v FROM (SELECT 'a' v UNION ALL SELECT 'b') x ORDER BY v DESC\r\n" +
                "IF @n > 1 BEGIN SELECT TOP 1 @t + v t FROM (SELECT 'c' v UNION ALL SELECT 'd') y ORDER BY v END ELSE SELECT 'no' t");
            Assert.Equal("bc", Assert.Single(dt.Rows.Cast<DataRow>())["t"]);
        }

        [Fact]
        public void ExitBackupQueryAndErrors()
        {
            // AGE.MAIN.vb MeClose: no backup history gives -1.
            string q = "SELECT isnull(DATEDIFF(d,max(backup_finish_date),convert(date,GETDATE())),-1) UBackup " +
                "FROM msdb.dbo.backupmediafamily INNER JOIN msdb.dbo.backupset ON msdb.dbo.backupmediafamily.media_set_id = msdb.dbo.backupset.media_set_id WHERE " +
                "(msdb.dbo.backupset.database_name LIKE  '" + Global.SQLConnect.Database + "')";
            // With no backup rows, max gives NULL, the DATEDIFF is NULL, and isnull turns it into
            // -1.
            Assert.Equal(-1, Convert.ToInt32(Scalar(q)));
            // The text is lowercased so the table name matches whatever case the server uses.
            Assert.Contains("nosuchtable", Assert.Throws<SqlException>(() => Scalar("Select X From NoSuchTable")).Message.ToLower());
        }

        [Fact]
        public void UndeclaredVariableRefusesTheBatch()
        {
            // Pagadoria's payment of several titles read @VLreceber, which it never supplied: SQL Server runs none of the batch.
            string sql = "Declare @xDia as Date; Select Top 1 @xDia=Dia From BancoConciliacao Where BancoContaNr=@BancoContaNr " +
                "if @xDia Is Null Begin Update PGTitulos Set ValorRecebido=@VLreceber Where PagarNr=@PagarNr Select @@ROWCOUNT ret End";
            // Error 137 is raised before anything runs, so neither the select nor the update takes
            // place.
            var ex = Assert.Throws<SqlException>(() => Scalar(sql, new SqlParameter("@BancoContaNr", 1), new SqlParameter("@PagarNr", -1)));
            Assert.Equal((137, "Must declare the scalar variable \"@VLreceber\"."), (ex.Number, ex.Errors[0].Message));
            // Once @VLreceber is supplied the batch runs. Either it returns 0 from @@ROWCOUNT, or
            // it returns no row, which Scalar gives as null and Convert.ToInt32 turns into 0.
            Assert.Equal(0, Convert.ToInt32(Scalar(sql, new SqlParameter("@BancoContaNr", 1), new SqlParameter("@PagarNr", -1), new SqlParameter("@VLreceber", 1))));
        }
    }
}
