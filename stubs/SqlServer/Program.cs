// Stand-in for Microsoft SQL Server: a TDS server on 127.0.0.1 that runs the T-SQL it receives on
// MariaDB (see Session.cs, Translator.cs). "--load file…" runs T-SQL scripts through it, batch by
// batch (split on GO lines), with System.Data.SqlClient like any client.
// Settings: AGE_SQL_PORT (TDS port), AGE_DB_PORT (MariaDB port), AGE_DB_NAME (default database),
// AGE_SQL_USER / AGE_SQL_PASSWORD (login used by --load), AGE_SQL_TRACE=1 (log the translated SQL).
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        static string Env(string name, string def) => string.IsNullOrEmpty(Environment.GetEnvironmentVariable(name)) ? def : Environment.GetEnvironmentVariable(name);

        static int Main(string[] args)
        {
            int port = int.Parse(Env("AGE_SQL_PORT", "14330"));
            Session.DbPort = int.Parse(Env("AGE_DB_PORT", "13306"));
            Session.DefaultDb = Env("AGE_DB_NAME", "AGE");
            Session.Trace = Env("AGE_SQL_TRACE", "") != "";
            if (args.Length > 0 && args[0] == "--load") return Load(port, args.Skip(1));
            var l = new TcpListener(IPAddress.Loopback, port);
            l.Start();
            Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port} (MariaDB port {Session.DbPort})");
            while (true)
            {
                var c = l.AcceptTcpClient(); c.NoDelay = true;
                new Thread(new Session(c).Run) { IsBackground = true }.Start();
            }
        }

        static int Load(int port, System.Collections.Generic.IEnumerable<string> files)
        {
            var cs = $"Data Source=127.0.0.1,{port};Initial Catalog={Session.DefaultDb};User ID={Env("AGE_SQL_USER", "age")};Password={Env("AGE_SQL_PASSWORD", "age-local")};Pooling=false";
            using (var c = new SqlConnection(cs))
            {
                c.Open();
                foreach (var f in files)
                    foreach (var batch in Regex.Split(File.ReadAllText(f), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                    {
                        if (batch.Trim() == "") continue;
                        try { using (var cmd = new SqlCommand(batch, c) { CommandTimeout = 0 }) cmd.ExecuteNonQuery(); }
                        catch (SqlException ex) { Console.Error.WriteLine($"{f}: {ex.Message}\n{batch.Trim()}"); return 1; }
                    }
            }
            return 0;
        }
    }
}
