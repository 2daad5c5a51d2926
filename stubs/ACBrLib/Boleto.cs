// Stand-in for the ACBrLib.Boleto wrapper (bank slips and CNAB files), which no registry serves:
// the types and members the program calls, doing their work for real with no engine behind them.
// The titles given to IncluirTitulos are kept; RetornaLinhaDigitavel builds the bar code and the
// typeable line by the FEBRABAN rules (due-date factor, value, the bank's free field, check digits);
// GerarRemessa writes a CNAB 400 remittance file (header, one line per title, trailer) and
// ObterRetorno reads a return file of the same layout; Imprimir writes the slips as a plain PDF of
// their fields and typeable line; EnviarEmail sends them through the configured SMTP server with
// that PDF attached. The free field follows Itaú (341, wallet/nosso número/agency/account with
// their modulo-10 digits); other banks get the agency, account and nosso número in the same places.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Text;
using ACBrLib.Core;
using ACBrLib.Core.Boleto;
using ACBrLib.Core.Config;

namespace ACBrLib.Boleto
{
    public enum CodigoJuros { cjValorDia }
    public enum CodigoNegativacao { cnNenhum }

    public class ACBrBoleto : ACBrLibHandle
    {
        readonly List<Titulo> titulos = new List<Titulo>();
        string dirArquivo = "", nomeArquivo = "";

        /// <summary>
        /// Both arguments are ignored in this stub, whereas the real wrapper initialises its native
        /// library with the given configuration file and key.
        /// </summary>
        public ACBrBoleto(string eArqConfig = "", string eChaveCrypt = "") { }
        public BoletoConfig Config { get; } = new BoletoConfig();
        public void LimparLista() { titulos.Clear(); }
        public void IncluirTitulos(Titulo[] novos) { titulos.AddRange(novos); }

        /// <summary>Folder (and file name, empty for "boletos") Imprimir writes its PDF to.</summary>
        public void SetDiretorioArquivo(string eDir, string eArq) { dirArquivo = eDir ?? ""; nomeArquivo = eArq ?? ""; }

        /// <summary>The PDF file Imprimir last wrote.</summary>
        public string ArquivoPDF { get; private set; } = "";

        /// <summary>
        /// eNomeImpressora is ignored in this stub and nothing goes to a printer: the slips are
        /// only written to a PDF file, whereas the real wrapper prints them.
        /// </summary>
        public void Imprimir(string eNomeImpressora = "")
        {
            string nome = nomeArquivo == "" ? "boletos" : Path.GetFileNameWithoutExtension(nomeArquivo);
            ArquivoPDF = Path.Combine(dirArquivo == "" ? Path.GetTempPath() : dirArquivo, nome + ".pdf");
            File.WriteAllBytes(ArquivoPDF, Pdf());
        }

        public void EnviarEmail(string ePara, string eAssunto, string eMensagem, string eCc)
        {
            var e = Config.Email;
            using (var msg = new MailMessage { From = new MailAddress(e.Conta, e.Nome), Subject = eAssunto, Body = eMensagem, IsBodyHtml = e.IsHTML })
            using (var smtp = new SmtpClient(e.Servidor, int.Parse(e.Porta)) { EnableSsl = e.SSL || e.TLS })
            {
                foreach (var para in (ePara ?? "").Split(';', ',').Where(x => x.Trim() != "")) msg.To.Add(para.Trim());
                foreach (var cc in (eCc ?? "").Split(';', ',').Where(x => x.Trim() != "")) msg.CC.Add(cc.Trim());
                if (!string.IsNullOrEmpty(e.Usuario)) smtp.Credentials = new NetworkCredential(e.Usuario, e.Senha);
                msg.Attachments.Add(new Attachment(new MemoryStream(Pdf()), "boleto.pdf", "application/pdf"));
                smtp.Send(msg);
            }
        }

        public string RetornaLinhaDigitavel(int indice)
        {
            string barras = CodigoBarras(titulos[indice]);
            string livre = barras.Substring(19);
            string c1 = barras.Substring(0, 4) + livre.Substring(0, 5), c2 = livre.Substring(5, 10), c3 = livre.Substring(15, 10);
            c1 += Modulo10(c1); c2 += Modulo10(c2); c3 += Modulo10(c3);
            return $"{c1.Substring(0, 5)}.{c1.Substring(5)} {c2.Substring(0, 5)}.{c2.Substring(5)} {c3.Substring(0, 5)}.{c3.Substring(5)} {barras[4]} {barras.Substring(5, 14)}";
        }

        /// <summary>The 44 digits of the bar code: bank, currency 9, check digit, due-date factor,
        /// value in cents (10 digits) and the bank's 25-digit free field.</summary>
        public string CodigoBarras(Titulo t)
        {
            string banco = Digitos(Config.Banco.Numero).PadLeft(3, '0');
            string semDv = banco + "9" + FatorVencimento(t.Vencimento).ToString("0000")
                + Math.Round(t.ValorDocumento * 100).ToString("0000000000", CultureInfo.InvariantCulture) + CampoLivre(t);
            return semDv.Substring(0, 4) + Modulo11(semDv) + semDv.Substring(4);
        }

        /// <summary>Days from 07/10/1997 to the due date; from 22/02/2025 (after 9999) it starts again at 1000.</summary>
        public static int FatorVencimento(DateTime vencimento)
        {
            DateTime d = vencimento.Date;
            return d >= new DateTime(2025, 2, 22) ? 1000 + (d - new DateTime(2025, 2, 22)).Days : (d - new DateTime(1997, 10, 7)).Days;
        }

        string CampoLivre(Titulo t)
        {
            string ag = N(Config.Cedente.Agencia, 4), conta = N(Config.Cedente.Conta, 5);
            string carteira = N(Carteira(t), 3), nn = NossoNumero8(t);
            if (Digitos(Config.Banco.Numero).TrimStart('0') == "341")
            {
                return carteira + nn + Modulo10(ag + conta + carteira + nn) + ag + conta + Modulo10(ag + conta) + "000";
            }
            return (carteira + nn + ag + conta).PadRight(25, '0').Substring(0, 25);
        }

        string Carteira(Titulo t) => string.IsNullOrEmpty(t.Carteira) ? Config.Cedente.Carteira : t.Carteira;
        // A number handed over as text may carry a decimal part ("101.0"), which is no digit of it.
        static string NossoNumero8(Titulo t) => N(decimal.TryParse(t.NossoNumero, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal n) ? decimal.Truncate(n).ToString("0", CultureInfo.InvariantCulture) : t.NossoNumero, 8);
        static string Digitos(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());

        public static int Modulo10(string s)
        {
            int soma = 0, peso = 2;
            for (int i = s.Length - 1; i >= 0; i--)
            {
                int p = (s[i] - '0') * peso;
                soma += p / 10 + p % 10;
                peso = peso == 2 ? 1 : 2;
            }
            return (10 - soma % 10) % 10;
        }

        public static int Modulo11(string s)
        {
            int soma = 0, peso = 2;
            for (int i = s.Length - 1; i >= 0; i--)
            {
                soma += (s[i] - '0') * peso;
                peso = peso == 9 ? 2 : peso + 1;
            }
            int dv = 11 - soma % 11;
            return dv == 0 || dv == 1 || dv >= 10 ? 1 : dv;
        }

        /// <summary>Writes eNomeArq in eDir: the CNAB 400 remittance of the titles kept.</summary>
        public void GerarRemessa(string eDir, int eNumArquivo, string eNomeArq)
        {
            var c = Config.Cedente;
            string banco = Digitos(Config.Banco.Numero).PadLeft(3, '0');
            string ag = N(c.Agencia, 4), conta = N(c.Conta, 5), dac = N(c.ContaDigito, 1);
            var linhas = new List<string>
            {
                "01REMESSA01" + A("COBRANCA", 15) + ag + "00" + conta + dac + A("", 8) + A(c.Nome, 30) + banco + A(NomeBanco(banco), 15)
                + DateTime.Today.ToString("ddMMyy") + A("", 294) + "000001"
            };
            foreach (var t in titulos)
            {
                string doc = Digitos(t.Sacado.CNPJCPF);
                linhas.Add("102" + N(Digitos(c.CNPJCPF), 14) + ag + "00" + conta + dac + A("", 4) + "0000" + A(t.NumeroDocumento, 25) + NossoNumero8(t)
                    + N("", 13) + N(Carteira(t), 3) + A("", 21) + "I" + "01" + A(t.NumeroDocumento, 10) + t.Vencimento.ToString("ddMMyy")
                    + V(t.ValorDocumento) + banco + "00000" + "01" + "N" + (t.DataDocumento == default ? DateTime.Today : t.DataDocumento).ToString("ddMMyy")
                    + A(t.Instrucao1, 2) + A(t.Instrucao2, 2) + V(t.ValorMoraJuros) + "000000" + V(0) + V(0) + V(0)
                    + (doc.Length > 11 ? "02" : "01") + N(doc, 14) + A(t.Sacado.Nome, 30) + A("", 10) + A(t.Sacado.Logradouro + " " + t.Sacado.Numero, 40)
                    + A(t.Sacado.Bairro, 12) + N(t.Sacado.CEP, 8) + A(t.Sacado.Cidade, 15) + A(t.Sacado.UF, 2) + A("", 30) + A("", 4) + "000000" + "00" + " "
                    + (linhas.Count + 1).ToString("000000"));
            }
            linhas.Add("9" + A("", 393) + (linhas.Count + 1).ToString("000000"));
            // The program's folders are Windows paths: under Mono a relative one keeps its backslashes in
            // one folder's name when made, where the file is written through the mapped path.
            Directory.CreateDirectory(eDir.Replace('\\', Path.DirectorySeparatorChar));
            File.WriteAllText(Path.Combine(eDir, eNomeArq), string.Join("\r\n", linhas) + "\r\n", Encoding.ASCII);
        }

        /// <summary>Reads eNomeArq in eDir, a CNAB 400 return file: the bank, account and cedente of its
        /// header and each title's occurrence, dates and amounts.</summary>
        public RetornoBoleto ObterRetorno(string eDir, string eNomeArq)
        {
            var ret = new RetornoBoleto();
            foreach (string l in File.ReadAllLines(Path.Combine(eDir, eNomeArq), Encoding.ASCII).Select(x => x.PadRight(400)))
            {
                if (l[0] == '0')
                {
                    ret.Banco.Numero = l.Substring(76, 3);
                    string conta = l.Substring(32, 5).Trim();
                    ret.Conta.Numero = conta == "" ? null : conta;
                    ret.Cedente.CodigoCedente = l.Substring(26, 4) + l.Substring(32, 6);
                }
                else if (l[0] == '1')
                {
                    ret.Cedente.CNPJCPF = l.Substring(3, 14);
                    var t = new RetornoTitulo
                    {
                        NossoNumero = l.Substring(85, 9),
                        NumeroDocumento = l.Substring(116, 10).Trim(),
                        CodTipoOcorrencia = Ocorrencia(l.Substring(108, 2)),
                        DescricaoTipoOcorrencia = l.Substring(108, 2),
                        DataOcorrencia = Data(l.Substring(110, 6)),
                        DataCredito = Data(l.Substring(295, 6)),
                        ValorDespesaCobranca = Valor(l.Substring(175, 13)),
                        ValorDesconto = Valor(l.Substring(240, 13)),
                        ValorRecebido = Valor(l.Substring(253, 13)),
                        ValorMoraJuros = Valor(l.Substring(266, 13)),
                    };
                    t.Sacado.Nome = l.Substring(324, 30).Trim();
                    ret.Titulos.Add(t);
                }
            }
            return ret;
        }

        static string Ocorrencia(string cod)
        {
            switch (cod)
            {
                case "06": case "07": case "08": case "10": return "toRetornoLiquidado";
                case "09": return "toRetornoBaixado";
                case "28": return "toRetornoDebitoTarifas";
                case "02": return "toRetornoRegistroConfirmado";
                default: return "toRetornoOutrasOcorrencias";
            }
        }

        static DateTime Data(string ddMMyy) => DateTime.TryParseExact(ddMMyy, "ddMMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d) ? d : default;
        static decimal Valor(string centavos) => decimal.TryParse(centavos, NumberStyles.None, CultureInfo.InvariantCulture, out decimal v) ? v / 100 : 0;
        static string A(string s, int n)
        {
            string t = new string((s ?? "").Normalize(NormalizationForm.FormD).Where(ch => CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark && ch < 128).ToArray()).ToUpperInvariant();
            return t.Length > n ? t.Substring(0, n) : t.PadRight(n);
        }
        static string N(string s, int n) { string d = Digitos(s); return d.Length > n ? d.Substring(d.Length - n) : d.PadLeft(n, '0'); }
        static string V(decimal v) => Math.Round(v * 100).ToString("0000000000000", CultureInfo.InvariantCulture);
        static string NomeBanco(string banco) => banco == "341" ? "BANCO ITAU SA" : banco == "001" ? "BANCO DO BRASIL" : banco == "237" ? "BRADESCO" : "BANCO " + banco;

        /// <summary>A PDF with a page per slip: cedente, payer, document, due date, value, nosso número
        /// and the typeable line.</summary>
        byte[] Pdf()
        {
            var paginas = new List<string>();
            for (int i = 0; i < titulos.Count; i++)
            {
                var t = titulos[i];
                var linhas = new[]
                {
                    "Boleto - " + NomeBanco(Digitos(Config.Banco.Numero).PadLeft(3, '0')),
                    "Beneficiario: " + Config.Cedente.Nome + "  CNPJ " + Config.Cedente.CNPJCPF,
                    "Agencia/Codigo: " + Config.Cedente.Agencia + " / " + Config.Cedente.Conta + "-" + Config.Cedente.ContaDigito,
                    "Pagador: " + t.Sacado.Nome + "  " + t.Sacado.CNPJCPF,
                    "Documento: " + t.NumeroDocumento + "   Nosso numero: " + Carteira(t) + "/" + NossoNumero8(t),
                    "Vencimento: " + t.Vencimento.ToString("dd/MM/yyyy") + "   Valor: " + t.ValorDocumento.ToString("N2", new CultureInfo("pt-BR")),
                    "Local de pagamento: " + t.LocalPagamento,
                    "Linha digitavel: " + RetornaLinhaDigitavel(i),
                }.Concat(t.Mensagem);
                var sb = new StringBuilder("BT /F1 11 Tf 50 780 Td 16 TL\n");
                foreach (string s in linhas) sb.Append("(" + A(s, 200).TrimEnd().Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)") + ") '\n");
                paginas.Add(sb.Append("ET").ToString());
            }
            var obj = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>" };
            var kids = new List<string>();
            foreach (string p in paginas)
            {
                obj.Add($"<< /Length {p.Length} >>\nstream\n{p}\nendstream");
                obj.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {obj.Count} 0 R >>");
                kids.Add($"{obj.Count} 0 R");
            }
            obj[1] = $"<< /Type /Pages /Kids [{string.Join(" ", kids)}] /Count {kids.Count} >>";
            var pdf = new StringBuilder("%PDF-1.4\n");
            var pos = new List<int>();
            for (int i = 0; i < obj.Count; i++) { pos.Add(pdf.Length); pdf.Append($"{i + 1} 0 obj\n{obj[i]}\nendobj\n"); }
            int xref = pdf.Length;
            pdf.Append($"xref\n0 {obj.Count + 1}\n0000000000 65535 f \n");
            foreach (int p in pos) pdf.Append(p.ToString("0000000000") + " 00000 n \n");
            pdf.Append($"trailer\n<< /Size {obj.Count + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
            return Encoding.ASCII.GetBytes(pdf.ToString());
        }
    }

    public class BancoBoleto { public string Numero { get; set; } }
    public class ContaBoleto { public string Numero { get; set; } }
    public class CedenteBoleto
    {
        public string CNPJCPF { get; set; }
        public string CodigoCedente { get; set; }
        public string Nome { get; set; }
        public string Agencia { get; set; }
        public string AgenciaDigito { get; set; }
        public string Conta { get; set; }
        public string ContaDigito { get; set; }
        public string Convenio { get; set; }
        /// <summary>Wallet of the account, for titles that bring none.</summary>
        public string Carteira { get; set; }
    }

    public class BoletoConfig
    {
        public readonly BancoBoleto Banco = new BancoBoleto();
        public readonly CedenteBoleto Cedente = new CedenteBoleto();
        public readonly DiretorioBoleto Diretorio = new DiretorioBoleto();
        public readonly ImpressaoBoleto Impressao = new ImpressaoBoleto();
        public readonly EmissorConfig<ACBrBoleto> SoftwareHouse = new EmissorConfig<ACBrBoleto>();
        public readonly EmailConfig<ACBrBoleto> Email = new EmailConfig<ACBrBoleto>();
    }

    public class DiretorioBoleto
    {
        public bool ImprimirMensagemPadrao { get; set; }
        public bool RemoveAcentosArqRemessa { get; set; }
        public bool LeCedenteRetorno { get; set; }
        public string DirArqRemessa { get; set; }
    }

    public class ImpressaoBoleto
    {
        public bool MostrarPreview { get; set; }
        public bool MostrarProgresso { get; set; }
        public string SoftwareHouse { get; set; }
        public string DirLogo { get; set; }
    }

    public class AvalistaBoleto
    {
        public string CNPJCPF { get; set; }
        public ACBrPessoa Pessoa { get; set; }
    }

    public class SacadoBoleto
    {
        public string Nome { get; set; }
        public string Email { get; set; }
        public string CNPJCPF { get; set; }
        public string Logradouro { get; set; }
        public string Numero { get; set; }
        public string Bairro { get; set; }
        public string Cidade { get; set; }
        public string UF { get; set; }
        public string CEP { get; set; }
        public AvalistaBoleto Avalista { get; } = new AvalistaBoleto();
    }

    public class Titulo
    {
        public SacadoBoleto Sacado { get; } = new SacadoBoleto();
        public string NumeroDocumento { get; set; }
        public string NossoNumero { get; set; }
        public string Carteira { get; set; }
        public DateTime DataDocumento { get; set; }
        public DateTime Vencimento { get; set; }
        public decimal ValorDocumento { get; set; }
        public string LocalPagamento { get; set; }
        public string Instrucao1 { get; set; }
        public string Instrucao2 { get; set; }
        public int DiasDeProtesto { get; set; }
        public CodigoNegativacao CodigoNegativacao { get; set; }
        public string CodigoMora { get; set; }
        public CodigoJuros CodigoMoraJuros { get; set; }
        public decimal ValorMoraJuros { get; set; }
        public DateTime DataMoraJuros { get; set; }
        public DateTime DataMulta { get; set; }
        public string ArquivoLogoEmp { get; set; }
        public List<string> Mensagem { get; } = new List<string>();
        public List<string> Detalhamento { get; } = new List<string>();
        public List<string> Informativo { get; } = new List<string>();
    }

    public class RetornoTitulo
    {
        public readonly SacadoBoleto Sacado = new SacadoBoleto();
        public string NossoNumero, NumeroDocumento, CodTipoOcorrencia, DescricaoTipoOcorrencia;
        public DateTime DataOcorrencia, DataCredito;
        public decimal ValorRecebido, ValorDespesaCobranca, ValorDesconto, ValorMoraJuros;
    }

    public class RetornoBoleto
    {
        public readonly BancoBoleto Banco = new BancoBoleto();
        public readonly ContaBoleto Conta = new ContaBoleto();
        public readonly CedenteBoleto Cedente = new CedenteBoleto();
        public readonly List<RetornoTitulo> Titulos = new List<RetornoTitulo>();
    }
}
