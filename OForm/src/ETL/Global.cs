using System;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.Data.SqlClient;
using System.Globalization;

namespace ETL {
	/// <summary>
	/// Application-wide static state shared by every form: session, user, connection and path
	/// settings.
	/// </summary>
	public class Global
	{
		public class Export
		{
			public string ExpInt = "236F6C333";
			public string ExpDou = "56672616762";
			public string ExpFlo = "6172696F37363532";
			public string ExpLon = "696E706A32332";
			public string ExpSin = "31312331";
			public string ExpDat = "54032303131236E";
			public string ExpBoo = "313230";
			public string ExpStr = "46F5E3233";
			public string ExpPtr = "246D656E7";
		}
		[Serializable()]
		[XmlRoot("row")]
		public struct Pesquisa
		{
			/// <summary>
			/// Layout values are H (horizontal), V (vertical) or T (title).
			/// </summary>
			public string layout;     // Segue o layout do filter screen, valores sao: H-Horinzontal, V-Vertical, T-Titulo
			public string header;     // Titulo (name) que aparece no find
			public string fixedcol;   // Qtde colunas que "podem" ficar fixas a esquerda, caso haja mais será fixado o máximo permitido
			public string colresize;    // Informa qual coluna vai ser apresentada no processo para redimencionar a grid [nome colunaname],[value coluna]
			public int rowtotal;    // Quantidade de linhas para calcular o total da tela
			public int colspan;       // Qtde. colunas que abrange o total da tela
			public string cmdspan;      // ** Reservado codigo expecifico para alteração
		}
		/// <summary>
		/// Row whose columns are the named decimal settings looked up by XECol.Decimal. It stays
		/// null until set.
		/// </summary>
		public static DataRow drDecimal;

		public static System.Windows.Forms.ErrorProvider FError = new System.Windows.Forms.ErrorProvider();
		public static Rectangle mdiclient = new Rectangle(0, 0, 0, 0);
		public static SqlConnection SQLConnect = new SqlConnection();
		public static DataTable dtquery = new DataTable();
		public static DataTable dtAcesso = new DataTable();
		/// <summary>
		/// Fixed en-US culture for values sent to the database, independent of the user's regional
		/// settings.
		/// </summary>
		public static CultureInfo culturebd = CultureInfo.CreateSpecificCulture("en-US");
		public static bool Confirma = false;
		public static bool KeyEnter = false;
		public static bool KeyShift = false;

		public static int CurConn = 0;
		public static string CurDB = "";
		public static string CurForm = "";// Variavel que guarda o nome do form Chamado. Ex. NF,ListaPedidos,NFNova,NFAltera
		/// <summary>
		/// The folder paths are built once from the startup folder and always end with a backslash,
		/// so callers append file names directly.
		/// </summary>
		public static string PathModels = Application.StartupPath + @"\Models\";
		public static string PathXML = Application.StartupPath + @"\XML\";  // path
		public static string PathRecursos = Application.StartupPath + @"\Recursos\";  // path
		public static string PathIcones = Application.StartupPath + @"\Icones\";  // path
		public static IntPtr CurHnwd = new IntPtr(0);
		/// <summary>
		/// Flags for invoking non-public instance methods by name through reflection, with case
		/// ignored.
		/// </summary>
		public static BindingFlags BindInvoke = BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.InvokeMethod;

		public static bool ByPass = false; // Desabilitar em producao
		public static bool IsDebug = true;  // Se e desenvolvimento
		public static string keyEmpresa = ""; // Codigo User
		public static int keyUsers = 0; // Qtde de users logados
		public static int keyUserNr = 0; // Codigo numerico do User
		public static string keyDoc = ""; // CNPJ Empresa
		public static string keyUser = ""; // Caption User
		public static string keyPass = ""; // User Password
		public static string keyTime = ""; // Timeout pass
		public static string keyLast = ""; // Last login
		public static string keySql = ""; // External SQL ConnectionPath
		public static string keyApl = ""; // External aplication
		/// <summary>
		/// true means SQL Server, false means MariaDB.
		/// </summary>
		public static bool keyRecs = false; // SQLserver = 1, MariaDB = 0

		public static bool GridNavigation = true;
		public static Keys KeyBrowse = Keys.Down;
	}
}
