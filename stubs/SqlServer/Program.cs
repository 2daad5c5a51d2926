using System;
using MySqlConnector;
class P { static void Main() {
  using (var c = new MySqlConnection("Server=127.0.0.1;Port=13399;User ID=age;Password=pw;SslMode=None")) {
    c.Open(); var cmd = new MySqlCommand("select 1", c); Console.WriteLine(cmd.ExecuteScalar()); }
}}
