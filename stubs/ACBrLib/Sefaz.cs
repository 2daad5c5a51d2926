// Stand-in for the tax authority (SEFAZ) behind the ACBrLib NF-e and MDF-e engines, which can't be
// had here, and for the pieces those engines share: the access key with its check digit, the
// authority's records, the plain PDF of a document (a renderer) and the mail of a document.
// The authority keeps its records in the folder $AGE_SEFAZ (stubs/services sets it; without it
// $AGE_DATA/sefaz, or ~/.age/sefaz): one file per document it authorized, <chave>.xml, holding the
// document as authorized, its state and its events, each with its NSU (the distribution number);
// inut/ holds the voided number ranges and nsu.txt the last NSU handed out.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml.Linq;
using ACBrLib.Core.Config;

namespace ACBrLib.Core
{
    /// <summary>The code an enum member stands for in the documents (SetProp matches it).</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class EnumValueAttribute : Attribute
    {
        public EnumValueAttribute(string value) { Value = value; }
        public string Value { get; }
    }

    public static class Sefaz
    {
        public const string DataHora = "yyyy-MM-ddTHH:mm:sszzz";

        public static string Pasta
        {
            get
            {
                string p = Environment.GetEnvironmentVariable("AGE_SEFAZ");
                if (string.IsNullOrEmpty(p))
                {
                    string d = Environment.GetEnvironmentVariable("AGE_DATA");
                    p = Path.Combine(string.IsNullOrEmpty(d) ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".age") : d, "sefaz");
                }
                Directory.CreateDirectory(Path.Combine(p, "inut"));
                return p;
            }
        }

        /// <summary>
        /// Signs each document not signed yet with the certificate (PFX data and PIN): its group inf
        /// (infNFe, infMDFe) gets an enveloped Signature beside it.
        /// </summary>
        public static void Assinar(IEnumerable<XElement> documentos, string inf, CertificadoConfig certificado)
        {
            if (string.IsNullOrEmpty(certificado.DadosPFX))
            {
                throw new InvalidOperationException("Certificado digital não informado.");
            }
            var cert = new X509Certificate2(Convert.FromBase64String(certificado.DadosPFX), certificado.Senha, X509KeyStorageFlags.Exportable);
            foreach (XElement doc in documentos.Where(n => Achar(n, "Signature") == null))
            {
                XElement grupo = Achar(doc, inf);
                byte[] dados = Encoding.UTF8.GetBytes(grupo.ToString(SaveOptions.DisableFormatting));
                byte[] assinatura;
                using (RSA rsa = cert.GetRSAPrivateKey())
                {
                    assinatura = rsa.SignData(dados, HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1);
                }
                XNamespace ds = "http://www.w3.org/2000/09/xmldsig#";
                grupo.Parent.Add(new XElement(ds + "Signature", new XElement(ds + "SignedInfo", new XElement(ds + "Reference", new XAttribute("URI", "#" + (string)grupo.Attribute("Id")),
                    new XElement(ds + "DigestValue", Convert.ToBase64String(SHA1.Create().ComputeHash(dados))))),
                    new XElement(ds + "SignatureValue", Convert.ToBase64String(assinatura)),
                    new XElement(ds + "KeyInfo", new XElement(ds + "X509Data", new XElement(ds + "X509Certificate", Convert.ToBase64String(cert.RawData))))));
            }
        }

        public static string Digitos(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());

        /// <summary>
        /// The 44-digit key: cUF(2) AAMM(4) CNPJ/CPF(14) mod(2) serie(3) número(9) tpEmis(1) código(8),
        /// then the check digit (module 11, weights 2 to 9 from the right; 0 when 10 or 11).
        /// </summary>
        public static string GerarChave(int cUF, int codigo, int modelo, int serie, int numero, int tpEmis, DateTime emissao, string cnpjcpf)
        {
            string c = cUF.ToString("00") + emissao.ToString("yyMM") + Digitos(cnpjcpf).PadLeft(14, '0') + modelo.ToString("00")
                + serie.ToString("000") + numero.ToString("000000000") + tpEmis.ToString("0") + codigo.ToString("00000000");
            return c + DigitoVerificador(c);
        }

        public static int DigitoVerificador(string chave43)
        {
            int soma = 0, peso = 2;
            for (int i = chave43.Length - 1; i >= 0; i--)
            {
                soma += (chave43[i] - '0') * peso;
                peso = peso == 9 ? 2 : peso + 1;
            }
            int dv = 11 - soma % 11;
            return dv >= 10 ? 0 : dv;
        }

        public static XElement Registro(string chave)
        {
            string f = Path.Combine(Pasta, Digitos(chave) + ".xml");
            return Digitos(chave).Length == 44 && File.Exists(f) ? XElement.Load(f) : null;
        }

        public static void Gravar(XElement registro) => registro.Save(Path.Combine(Pasta, (string)registro.Attribute("chave") + ".xml"));

        public static IEnumerable<XElement> Registros() => Directory.GetFiles(Pasta, "*.xml").Select(XElement.Load);

        public static IEnumerable<XElement> Inutilizadas() => Directory.GetFiles(Path.Combine(Pasta, "inut"), "*.xml").Select(XElement.Load);

        public static long ProximoNSU()
        {
            string f = Path.Combine(Pasta, "nsu.txt");
            long n = (File.Exists(f) ? long.Parse(File.ReadAllText(f).Trim()) : 0) + 1;
            File.WriteAllText(f, n.ToString());
            return n;
        }

        public static long UltimoNSU()
        {
            string f = Path.Combine(Pasta, "nsu.txt");
            return File.Exists(f) ? long.Parse(File.ReadAllText(f).Trim()) : 0;
        }

        /// <summary>A protocol number: the UF code, the year and the next NSU (15 digits).</summary>
        public static string Protocolo(string chave) => (chave.Length >= 2 ? chave.Substring(0, 1) : "1") + DateTime.Now.ToString("yy") + ProximoNSU().ToString("000000000000");

        /// <summary>Registers the event on the authorized key; the answer is its cStat and reason.</summary>
        public static (int cStat, string xMotivo, string nProt) Evento(string chave, string tpEvento, int nSeq, string cnpj, XElement detalhe)
        {
            XElement reg = Registro(chave);
            if (reg == null)
            {
                return (217, "Rejeição: Documento não consta na base de dados da SEFAZ", "");
            }
            string st = (string)reg.Attribute("cStat");
            if (st == "101" || st == "132" && tpEvento != "110112")
            {
                return (st == "101" ? 218 : 631, st == "101" ? "Rejeição: Documento já está cancelado na base de dados da SEFAZ" : "Rejeição: Documento já encerrado", "");
            }
            if (reg.Elements("evento").Any(e => (string)e.Attribute("tpEvento") == tpEvento && (int)e.Attribute("nSeqEvento") == nSeq))
            {
                return (573, "Rejeição: Duplicidade de Evento", "");
            }
            string prot = Protocolo(chave);
            reg.Add(new XElement("evento", new XAttribute("tpEvento", tpEvento), new XAttribute("nSeqEvento", nSeq), new XAttribute("CNPJ", Digitos(cnpj)),
                new XAttribute("nProt", prot), new XAttribute("dhRegEvento", DateTime.Now.ToString(DataHora)), new XAttribute("nsu", ProximoNSU()), detalhe));
            if (tpEvento == "110111") reg.SetAttributeValue("cStat", "101");
            if (tpEvento == "110112") reg.SetAttributeValue("cStat", "132");
            Gravar(reg);
            return (135, "Evento registrado e vinculado ao documento", prot);
        }

        /// <summary>The element of that local name anywhere under x, or null.</summary>
        public static XElement Achar(XElement x, string nome) => x?.DescendantsAndSelf().FirstOrDefault(e => e.Name.LocalName == nome);

        public static string Valor(XElement x, string nome) => Achar(x, nome)?.Value ?? "";

        /// <summary>
        /// A plain PDF (A4 pages of 60 lines in 9pt Courier, Latin-1 text) of the lines.
        /// </summary>
        public static void Pdf(string arquivo, List<string> linhas)
        {
            var pages = Enumerable.Range(0, Math.Max(1, (linhas.Count + 59) / 60)).Select(i => linhas.Skip(i * 60).Take(60).ToList()).ToList();
            var objs = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>" };
            var kids = new List<string>();
            Encoding latin1 = Encoding.GetEncoding(28591);
            foreach (List<string> page in pages)
            {
                var text = new StringBuilder("BT /F1 9 Tf 40 800 Td 12 TL\n");
                foreach (string l in page)
                {
                    text.Append('(').Append(l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") '\n");
                }
                text.Append("ET");
                objs.Add("<< /Length " + latin1.GetByteCount(text.ToString()) + " >>\nstream\n" + text + "\nendstream");
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + objs.Count + " 0 R >>");
                kids.Add(objs.Count + " 0 R");
            }
            objs[1] = "<< /Type /Pages /Kids [" + string.Join(" ", kids) + "] /Count " + kids.Count + " >>";
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(arquivo)));
            using (var ms = new FileStream(arquivo, FileMode.Create))
            {
                var offsets = new List<long>();
                void Write(string s) { byte[] b = latin1.GetBytes(s); ms.Write(b, 0, b.Length); }
                Write("%PDF-1.4\n");
                for (int i = 0; i < objs.Count; i++)
                {
                    offsets.Add(ms.Position);
                    Write((i + 1) + " 0 obj\n" + objs[i] + "\nendobj\n");
                }
                long xref = ms.Position;
                Write("xref\n0 " + (objs.Count + 1) + "\n0000000000 65535 f \n" + string.Concat(offsets.Select(o => o.ToString("0000000000") + " 00000 n \n")));
                Write("trailer\n<< /Size " + (objs.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            }
        }

        /// <summary>Sends the mail through the configured SMTP server, with the files attached.</summary>
        public static void Email<T>(Config.EmailConfig<T> cfg, string para, string[] cc, string assunto, string mensagem, IEnumerable<string> anexos)
        {
            using (var msg = new MailMessage { From = new MailAddress(cfg.Conta, cfg.Nome ?? ""), Subject = assunto ?? "", Body = mensagem ?? "", IsBodyHtml = cfg.IsHTML, BodyEncoding = Encoding.UTF8 })
            using (var smtp = new SmtpClient(cfg.Servidor, int.Parse(cfg.Porta)) { EnableSsl = cfg.SSL || cfg.TLS })
            {
                foreach (string a in (para ?? "").Split(';', ',').Concat(cc ?? new string[0]).Select(s => s.Trim()).Where(s => s != ""))
                {
                    msg.To.Add(a);
                }
                foreach (string f in anexos.Where(File.Exists))
                {
                    msg.Attachments.Add(new Attachment(f));
                }
                // An account with a password authenticates; without one the server is used as it is.
                if (!string.IsNullOrEmpty(cfg.Usuario) && !string.IsNullOrEmpty(cfg.Senha))
                {
                    smtp.Credentials = new System.Net.NetworkCredential(cfg.Usuario, cfg.Senha);
                }
                try
                {
                    smtp.Send(msg);
                }
                finally
                {
                    // The attachments hold their files open (Mono's MailMessage.Dispose does not release them).
                    foreach (Attachment a in msg.Attachments) a.Dispose();
                }
            }
        }

        public static string Texto(object v) => v is decimal d ? d.ToString("0.00##", CultureInfo.InvariantCulture)
            : v is DateTime t ? (t.TimeOfDay == TimeSpan.Zero ? t.ToString("yyyy-MM-dd") : t.ToString(DataHora))
            : v is Enum ? (v.GetType().GetField(v.ToString())?.GetCustomAttributes(typeof(EnumValueAttribute), false).Cast<EnumValueAttribute>().FirstOrDefault()?.Value ?? Convert.ToInt32(v).ToString())
            : Convert.ToString(v, CultureInfo.InvariantCulture);

        /// <summary>
        /// The members of a group the program set, in the order they are declared, as elements:
        /// a text not empty, a number not zero, a date given; groups and lists are left to the caller.
        /// </summary>
        public static IEnumerable<XElement> Campos(XNamespace ns, object g, params string[] fora)
        {
            foreach (var m in g.GetType().GetMembers().Where(m => m is System.Reflection.PropertyInfo || m is System.Reflection.FieldInfo))
            {
                Type t = m is System.Reflection.PropertyInfo p ? p.PropertyType : ((System.Reflection.FieldInfo)m).FieldType;
                if (fora.Contains(m.Name) || !(t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime)))
                {
                    continue;
                }
                object v = m is System.Reflection.PropertyInfo pi ? pi.GetValue(g) : ((System.Reflection.FieldInfo)m).GetValue(g);
                bool vazio = v == null || v is string s && s == "" || v is DateTime d && d == DateTime.MinValue
                    || !(v is Enum) && !(v is string) && !(v is DateTime) && Convert.ToDecimal(v) == 0;
                if (!vazio)
                {
                    yield return new XElement(ns + m.Name, Texto(v));
                }
            }
        }
    }
}
