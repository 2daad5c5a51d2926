/*
 * Keeps the shared Global.SQLConnect in step with a requested connection string: ActiveConn
 * reconnects through DBSQL.Funcs.SQLConn only when the string differs, CloseConnection closes and
 * disposes it, and ReturnConnection reports its current string. Each method reads Global.CurDB,
 * but both of its branches act on Global.SQLConnect.
 */
using System;
using System.Data.SqlClient;
using ETL;

namespace DBConn
{
	public class Funcs
	{
		public static bool ActiveConn(string conect)
		{
			// Stays true when the string already matches, so no reconnect happens; otherwise it
			// carries SQLConn's result.
			bool Success = true;
			string CurDB = Global.CurDB.ToLower(); 
			
			if (CurDB == "sqlserver") 
   			{
   				if (Global.SQLConnect.ConnectionString != conect)
                {
                   	Success = DBSQL.Funcs.SQLConn(conect);
                }
   			}
   			else
   			{
                if (Global.SQLConnect.ConnectionString != conect)
                {
                   	Success = DBSQL.Funcs.SQLConn(conect);
                }
   			}
   			return Success;
		}
		
		public static void CloseConnection() 
		{
			string CurDB = Global.CurDB.ToLower(); 
  			
   			if (CurDB == "sqlserver") 
   			{
            	Global.SQLConnect.Close();
            	Global.SQLConnect.Dispose();
   			}
   			else
   			{
				Global.SQLConnect.Close();
            	Global.SQLConnect.Dispose();
   			}
		}
		
		public static string ReturnConnection() 
		{
			string returno = "";
			string CurDB = Global.CurDB.ToLower(); 
  			
   			if (CurDB == "sqlserver") 
   			{
            	returno = Global.SQLConnect.ConnectionString;
   			}
   			else
   			{
            	returno = Global.SQLConnect.ConnectionString;
   			}
   			return returno;
		}		
		
	}
}
