/*
 * Builds a comma-separated list of bracketed month-year column names for the twelve months of one
 * year, span names per month, each optionally wrapped in a call named by cmd.
 */
using System.Linq;

namespace OPivot
{
    public class Funcs
    {
        public static string ColsMesesAno(int  Ano, int span, string  cmd,string xName="")
        {
            string cols = "";
            string[] Cmds = cmd.Split(',');
            for (int n = 1; n < 13; n++)
            {  
                for (int i = 0; i < span; i++)
                {
                    string Sufixo = string.Join("", Enumerable.Repeat("_", i));
                    string sCol = n.ToString() + "-" + Ano.ToString();
                    string ColRet = "[" + System.Convert.ToDateTime(sCol).ToString("M-yyyy")+ xName + Sufixo +"]";
                    string col = ColRet;
                    // cmd needs at least span entries; with cmd "SUM,MAX" and span 2, January 2024
                    // gives "SUM([1-2024]) [1-2024]" and "MAX([1-2024_]) [1-2024_]".
                    if (cmd != "") col = Cmds[i] + "(" + ColRet + ") " + ColRet;
                    cols = cols + col + ",";
                }
            }

            // A span of 0 builds no names, so an empty string is returned.
            return cols.TrimEnd(',');
        }

    }
}
