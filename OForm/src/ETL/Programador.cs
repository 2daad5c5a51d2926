using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace ETL
{
    /// <summary>
    /// Developer window, for a debugger session or user -1000 only. Writing "dictionary,form,"
    /// into its DDE box shows XML\dictionary.xml for editing; a changed text is saved back when
    /// the window closes. The static DDE reaches the box of one shared window.
    /// </summary>
    public class Programador : Form
    {
        private static Programador shared;
        private readonly TextBox Dicionario = new TextBox { Name = "Dicionario", Multiline = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill };
        private string file = "";

        public Programador()
        {
            TextBox dde = new TextBox { Name = "DDE", Dock = DockStyle.Top, ReadOnly = true };
            dde.TextChanged += (s, e) => Abrir(dde.Text);
            Controls.Add(Dicionario);
            Controls.Add(dde);
            Size = new Size(800, 600);
            FormClosing += (s, e) => { if (Dicionario.Modified) File.WriteAllText(file, Dicionario.Text); };
        }

        public static TextBox DDE => (TextBox)(shared == null || shared.IsDisposed ? shared = new Programador() : shared).Controls["DDE"];

        private void Abrir(string dde)
        {
            string[] names = dde.Split(',');
            if (names.Length < 2 || !(Debugger.IsAttached || Global.keyUserNr == -1000))
            {
                return;
            }
            file = Global.PathXML + names[0] + ".xml";
            Text = names[1] + " - " + file;
            Dicionario.Text = File.Exists(file) ? File.ReadAllText(file) : "";
            Dicionario.Modified = false;
            Show();
        }
    }
}
