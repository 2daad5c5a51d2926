// Stand-in for the ACBrLib.ETQ wrapper (label printers), which no registry serves: the members the
// program calls. The printer is a device, so this writes what would be sent to it: each label's
// commands in the chosen model's language (Config.Modelo 1 PPLA, 2 PPLB, 3 ZPLII, 4 EPL2) with the
// texts and barcodes given, appended to the printer's file (Config.Porta): "RAW:<name>" is the file
// <name> in the program's folder, anything else a file path.
using System;
using System.IO;
using System.Text;
using ACBrLib.Core;
using ACBrLib.Core.ETQ;

namespace ACBrLib.ETQ
{
    public class ACBrETQ : ACBrLibHandle
    {
        readonly StringBuilder labels = new StringBuilder();
        readonly StringBuilder label = new StringBuilder();
        bool active;

        /// <summary>
        /// Both arguments are ignored here. The real wrapper starts its native library with this
        /// configuration file and key.
        /// </summary>
        public ACBrETQ(string eArqConfig = "", string eChaveCrypt = "") { }
        public ETQConfig Config { get; } = new ETQConfig();

        /// <summary>
        /// Nothing is opened here: activation only checks the model and port and sets the flag that
        /// Line and Imprimir require. The real wrapper activates the device on its port.
        /// </summary>
        public void Ativar()
        {
            if (Config.Modelo < 1 || Config.Modelo > 4) throw new InvalidOperationException("Modelo de impressora não definido.");
            if (string.IsNullOrEmpty(Config.Porta)) throw new InvalidOperationException("Porta da impressora não definida.");
            active = true;
        }

        public void Desativar()
        {
            active = false;
            labels.Clear();
            label.Clear();
        }

        string Model => new[] { "", "PPLA", "PPLB", "ZPLII", "EPL2" }[Config.Modelo];

        void Line(string command)
        {
            if (!active) throw new InvalidOperationException("Impressora não ativada.");
            label.Append(command).Append("\r\n");
        }

        public void IniciarEtiqueta()
        {
            label.Clear();
            switch (Model)
            {
                case "PPLA": Line("\u0002L"); Line("D11"); Line("H" + Config.Temperatura.ToString("00")); break;
                case "ZPLII": Line("^XA"); Line("^LH" + Config.MargemEsquerda + ",0"); break;
                default: Line("N"); Line("D" + Config.Temperatura); Line("S" + Config.Velocidade); break;
            }
        }

        /// <summary>
        /// aAvancoEtq is ignored here, while the real wrapper passes it to the library as the label
        /// feed.
        /// </summary>
        public void FinalizarEtiqueta(int aCopias, int aAvancoEtq)
        {
            switch (Model)
            {
                case "PPLA": Line("Q" + aCopias.ToString("0000")); Line("E"); break;
                case "ZPLII": Line("^PQ" + aCopias); Line("^XZ"); break;
                default: Line("P" + aCopias); break;
            }
            labels.Append(label);
            label.Clear();
        }

        /// <summary>Sends the labels finished so far, the whole batch aCopias times.</summary>
        public void Imprimir(int aCopias, int aAvancoEtq)
        {
            if (!active) throw new InvalidOperationException("Impressora não ativada.");
            string porta = Config.Porta.StartsWith("RAW:", StringComparison.OrdinalIgnoreCase)
                ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Config.Porta.Substring(4))
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Config.Porta);
            string dir = Path.GetDirectoryName(porta);
            if (dir != "") Directory.CreateDirectory(dir);
            var batch = new StringBuilder();
            for (int i = 0; i < Math.Max(1, aCopias); i++) batch.Append(labels);
            File.AppendAllText(porta, batch.ToString(), Encoding.GetEncoding("iso-8859-1"));
            labels.Clear();
        }

        public void ImprimirTexto(int orientacao, string fonte, int multiplicadorH, int multiplicadorV, int vertical,
            int horizontal, string texto, int subFonte, bool imprimirReverso)
        {
            switch (Model)
            {
                case "PPLA": Line($"{orientacao + 1}{fonte}{multiplicadorH}{multiplicadorV}{subFonte:000}{vertical:0000}{horizontal:0000}{texto}"); break;
                case "ZPLII": Line($"^FO{horizontal},{vertical}{(imprimirReverso ? "^FR" : "")}^A{fonte}{"NRIB"[orientacao % 4]},{multiplicadorV * 10},{multiplicadorH * 10}^FD{texto}^FS"); break;
                default: Line($"A{horizontal},{vertical},{orientacao},{fonte},{multiplicadorH},{multiplicadorV},{(imprimirReverso ? "R" : "N")},\"{texto.Replace("\"", "\\\"")}\""); break;
            }
        }

        public void ImprimirBarras(int orientacao, int tipoBarras, int larguraBarraLarga, int larguraBarraFina, int vertical,
            int horizontal, string texto, int alturaCodBarras, int exibeCodigo)
        {
            // tipoBarras: 0 EAN-13, 1 EAN-8, 2 UPC-A, 3 Code 39, 4 Code 128, as each language names them.
            int t = Math.Max(0, Math.Min(4, tipoBarras));
            switch (Model)
            {
                case "PPLA": Line($"{orientacao + 1}{"FGBAE"[t]}{larguraBarraLarga}{larguraBarraFina}{alturaCodBarras:000}{vertical:0000}{horizontal:0000}{texto}"); break;
                case "ZPLII":
                    Line($"^FO{horizontal},{vertical}^BY{larguraBarraFina},{(double)larguraBarraLarga / Math.Max(1, larguraBarraFina):0.0}" +
                         $"^B{"E8U3C"[t]}{"NRIB"[orientacao % 4]},{alturaCodBarras},{(exibeCodigo != 0 ? "Y" : "N")},N^FD{texto}^FS");
                    break;
                default: Line($"B{horizontal},{vertical},{orientacao},{new[] { "E30", "E80", "UA0", "3", "1" }[t]},{larguraBarraFina},{larguraBarraLarga},{alturaCodBarras},{(exibeCodigo != 0 ? "B" : "N")},\"{texto}\""); break;
            }
        }

        public void ImprimirCaixa(int vertical, int horizontal, int largura, int altura, int espessuraVertical, int espessuraHorizontal)
        {
            switch (Model)
            {
                case "PPLA": Line($"1X11000{vertical:0000}{horizontal:0000}B{largura:000}{altura:000}{espessuraHorizontal:000}{espessuraVertical:000}"); break;
                case "ZPLII": Line($"^FO{horizontal},{vertical}^GB{largura},{altura},{Math.Max(espessuraVertical, espessuraHorizontal)}^FS"); break;
                default: Line($"X{horizontal},{vertical},{Math.Max(espessuraVertical, espessuraHorizontal)},{horizontal + largura},{vertical + altura}"); break;
            }
        }

        public void ImprimirLinha(int vertical, int horizontal, int largura, int altura)
        {
            switch (Model)
            {
                case "PPLA": Line($"1X11000{vertical:0000}{horizontal:0000}L{largura:000}{altura:000}"); break;
                case "ZPLII": Line($"^FO{horizontal},{vertical}^GB{largura},{altura},{Math.Min(largura, altura)}^FS"); break;
                default: Line($"LO{horizontal},{vertical},{largura},{altura}"); break;
            }
        }

        public void ImprimirImagem(int multiplicadorImagem, int vertical, int horizontal, string nomeImagem)
        {
            switch (Model)
            {
                case "PPLA": Line($"1Y11{multiplicadorImagem}00{vertical:0000}{horizontal:0000}{nomeImagem}"); break;
                case "ZPLII": Line($"^FO{horizontal},{vertical}^XG{nomeImagem},{multiplicadorImagem},{multiplicadorImagem}^FS"); break;
                default: Line($"GG{horizontal},{vertical},\"{nomeImagem}\""); break;
            }
        }
    }

    /// <summary>
    /// Plain fields, unlike the real wrapper, whose settings go through the library's
    /// configuration. Avanco, PaginaDeCodigo, LimparMemoria, Unidade and DPI are not read by this
    /// stub.
    /// </summary>
    public class ETQConfig
    {
        public string Porta;
        public int Modelo, Avanco;
        public ETQPageCode PaginaDeCodigo;
        public bool LimparMemoria;
        public ETQUnidade Unidade;
        public int Temperatura, DPI, Velocidade, MargemEsquerda;
    }
}
