using System;
using MySqlConnector;
class P { static void Main() {
  using (var c = new MySqlConnection("Server=127.0.0.1;Port=13399;User ID=age;Password=pw;Database=t;SslMode=None;AllowUserVariables=true")) {
    c.Open();
    foreach (var s in new[]{"drop function if exists tsql_bit","create function tsql_bit(v varchar(64)) returns boolean return case when v is null then null when v='true' then 1 when v='false' then 0 else v+0<>0 end",
      "drop table if exists x", "create table x (id int auto_increment primary key, s varchar(50), t longtext, d decimal(18,2), b boolean, dt datetime(3), da date, ti time(6), bl longblob, vb varbinary(20), g char(36), u tinyint unsigned, f double, m decimal(19,4), n varchar(50) not null default '')"}) new MySqlCommand(s, c).ExecuteNonQuery();
    var cmd = new MySqlCommand("select x.*, tsql_bit(5) bb, concat_ws('', 'a', 1) cc, cast(last_insert_id() as decimal(38,0)) li, 1 one, count(*) cnt, now(3) nw, @zz zz, 1.5 dec1, null nn from x", c);
    using (var r = cmd.ExecuteReader()) {
      foreach (var col in r.GetColumnSchema()) Console.WriteLine($"{col.ColumnName} {col.DataTypeName} {col.DataType} size={col.ColumnSize} p={col.NumericPrecision} s={col.NumericScale} null={col.AllowDBNull} ai={col.IsAutoIncrement} key={col.IsKey} base={col.BaseTableName}.{col.BaseColumnName} ro={col.IsReadOnly}");
    }
  }
}}
