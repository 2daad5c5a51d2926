// Stand-in for the ACBrLib.MDFe wrapper (MDF-e), which no registry serves: the types and members
// the program calls, doing their work. The manifests loaded (CarregarManifesto, CarregarXML) are
// kept as MDF-e XML (MDFeXml.Gerar builds it from the fields the program set, with the access key
// and its check digit); Validar refuses a manifest lacking what its groups require; Enviar,
// Consultar, Cancelar and EnviarEvento (closing, driver) are answered by the authority stand-in of
// Sefaz.cs; Imprimir writes the DAMDFE as a plain PDF beside the manifests (PathMDFe).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using ACBrLib.Core;
using ACBrLib.Core.Config;
using ACBrLib.Core.DFe;

namespace ACBrLib.MDFe
{
    public class ACBrMDFe : ACBrLibHandle
    {
        internal static readonly XNamespace ns = "http://www.portalfiscal.inf.br/mdfe";
        readonly List<XElement> manifestos = new List<XElement>();
        readonly List<EventoMDFeBase> eventos = new List<EventoMDFeBase>();

        /// <summary>
        /// Both arguments are ignored here. The real wrapper starts its native library with this
        /// configuration file and key.
        /// </summary>
        public ACBrMDFe(string eArqConfig = "", string eChaveCrypt = "") { }
        public MDFeConfig Config { get; } = new MDFeConfig();
        public void LimparLista() => manifestos.Clear();
        public void LimparListaEventos() => eventos.Clear();
        public void CarregarXML(string eArquivoOuXml) => manifestos.Add(XElement.Parse(eArquivoOuXml.TrimStart().StartsWith("<") ? eArquivoOuXml : File.ReadAllText(eArquivoOuXml)));
        public void CarregarManifesto(Manifesto manifesto) => manifestos.Add(MDFeXml.Gerar(manifesto, Config.Ambiente));
        public void CarregarEvento(EventoMDFeBase evento) => eventos.Add(evento);

        /// <summary>The event of the INI text ToString gives (the program renames CNPJ to CNPJCPF).</summary>
        public void CarregarEventoINI(string eArquivoOuIni) => eventos.Add(EventoMDFeBase.DoIni(File.Exists(eArquivoOuIni) ? File.ReadAllText(eArquivoOuIni) : eArquivoOuIni));

        static string Chave(XElement m) => Sefaz.Digitos((string)Sefaz.Achar(m, "infMDFe")?.Attribute("Id"));

        /// <summary>Signs each manifest with the certificate of Config.DFe (PFX data and PIN).</summary>
        public void Assinar() => Sefaz.Assinar(manifestos, "infMDFe", Config.DFe);

        /// <summary>Throws with every field a manifest lacks (the required fields of its groups).</summary>
        public void Validar()
        {
            string erros = string.Join(Environment.NewLine, manifestos.SelectMany(MDFeXml.Faltas));
            if (erros != "")
            {
                throw new InvalidOperationException("Falha na validação dos dados do manifesto:" + Environment.NewLine + erros);
            }
        }

        /// <summary>The business rules (documents counted, states, loading and unloading); empty when all pass.</summary>
        public string ValidarRegrasdeNegocios() => string.Join(Environment.NewLine, manifestos.SelectMany(MDFeXml.Regras));

        public string ObterXml(int aIndex) => manifestos[aIndex].ToString();

        public void GravarXml(int aIndex, string eNomeArquivo = "", string ePathArquivo = "")
        {
            string pasta = string.IsNullOrEmpty(ePathArquivo) ? Config.PathMDFe : ePathArquivo;
            Directory.CreateDirectory(pasta);
            manifestos[aIndex].Save(Path.Combine(pasta, string.IsNullOrEmpty(eNomeArquivo) ? Chave(manifestos[aIndex]) + "-mdfe.xml" : eNomeArquivo));
        }

        /// <summary>107 while the web services file the configuration names (IniServicos) is there.</summary>
        public StatusServicoResposta StatusServico() => !string.IsNullOrEmpty(Config.IniServicos) && !File.Exists(Config.IniServicos)
            ? new StatusServicoResposta { CStat = 999, XMotivo = "Arquivo de serviços não encontrado: " + Config.IniServicos }
            : new StatusServicoResposta { CStat = 107, XMotivo = "Serviço em Operação" };

        /// <summary>
        /// Sends the manifest loaded (synchronous answer in Envio): authorized (100, protocol, date)
        /// unless it lacks a field (225), its number is already authorized (539) or one of its NF-e
        /// is not authorized at the authority (611). The authorized manifest becomes mdfeProc in the
        /// list, saved as &lt;key&gt;-mdfe.xml in PathMDFe when SalvarArq.
        /// </summary>
        public EnvioRetornoResposta Enviar(int aLote, bool imprimir = false, bool sincrono = false)
        {
            // sincrono is ignored and aLote only feeds NRec: every call answers at once, with the
            // last manifest's status copied into Envio. The real wrapper, when not synchronous,
            // leaves the result for the receipt query.
            var ret = new EnvioRetornoResposta { Envio = new EnvioResposta { CStat = 103, XMotivo = "Lote recebido com sucesso", NRec = DateTime.Now.ToString("yyMMddHHmmss") + aLote.ToString("000") } };
            ret.Retorno = new RetornoResposta { CStat = 104, XMotivo = "Lote processado" };
            for (int i = 0; i < manifestos.Count; i++)
            {
                XElement m = manifestos[i];
                if (Sefaz.Achar(m, "protMDFe") != null)
                {
                    continue;
                }
                string chave = Chave(m);
                var item = new RetornoItemResposta { chDFe = chave };
                string emit = Sefaz.Digitos(Sefaz.Valor(Sefaz.Achar(m, "emit"), "CNPJ") + Sefaz.Valor(Sefaz.Achar(m, "emit"), "CPF"));
                int serie = int.Parse("0" + Sefaz.Valor(m, "serie")), nMDF = int.Parse("0" + Sefaz.Valor(m, "nMDF"));
                List<string> faltas = MDFeXml.Faltas(m).Concat(MDFeXml.Regras(m)).ToList();
                string semNota = m.Descendants(ns + "chNFe").Select(c => c.Value).FirstOrDefault(c => (string)Sefaz.Registro(c)?.Attribute("cStat") != "100");
                if (faltas.Count > 0)
                {
                    (item.cStat, item.xMotivo) = (225, "Rejeição: Falha no Schema XML do MDF-e: " + faltas[0]);
                }
                else if (Sefaz.Registros().Any(r => (string)r.Attribute("modelo") == "58" && (string)r.Attribute("emit") == emit && (int)r.Attribute("serie") == serie && (int)r.Attribute("nNF") == nMDF))
                {
                    (item.cStat, item.xMotivo) = (539, "Rejeição: Duplicidade de MDF-e");
                }
                else if (semNota != null)
                {
                    (item.cStat, item.xMotivo) = (611, "Rejeição: NF-e informada não autorizada: " + semNota);
                }
                else
                {
                    (item.cStat, item.xMotivo, item.nProt) = (100, "Autorizado o uso do MDF-e", Sefaz.Protocolo(chave));
                    string dh = DateTime.Now.ToString(Sefaz.DataHora);
                    XElement proc = new XElement(ns + "mdfeProc", new XAttribute("versao", "3.00"), m,
                        new XElement(ns + "protMDFe", new XAttribute("versao", "3.00"), new XElement(ns + "infProt",
                            new XElement(ns + "tpAmb", Sefaz.Valor(m, "tpAmb")), new XElement(ns + "chMDFe", chave), new XElement(ns + "dhRecbto", dh),
                            new XElement(ns + "nProt", item.nProt), new XElement(ns + "cStat", 100), new XElement(ns + "xMotivo", item.xMotivo))));
                    manifestos[i] = proc;
                    if (Config.SalvarArq && !string.IsNullOrEmpty(Config.PathMDFe))
                    {
                        Directory.CreateDirectory(Config.PathMDFe);
                        proc.Save(Path.Combine(Config.PathMDFe, chave + "-mdfe.xml"));
                    }
                    Sefaz.Gravar(new XElement("registro", new XAttribute("chave", chave), new XAttribute("modelo", "58"), new XAttribute("emit", emit),
                        new XAttribute("serie", serie), new XAttribute("nNF", nMDF), new XAttribute("cStat", "100"), new XAttribute("nProt", item.nProt),
                        new XAttribute("dhRecbto", dh), new XAttribute("nsu", Sefaz.ProximoNSU()), new XElement("doc", proc)));
                }
                ret.Retorno.Items.Add(item);
                // The synchronous answer: the manifest's own status and reason in Envio.
                ret.Envio.CStat = item.cStat;
                ret.Envio.XMotivo = item.xMotivo;
                ret.Envio.ItemResposta = item;
            }
            // When printing is asked for and the last status is 100, every manifest in the list is
            // printed, including any that were skipped or refused.
            if (imprimir && ret.Envio.CStat == 100)
            {
                Imprimir();
            }
            return ret;
        }

        /// <summary>The state of a key (or of the manifest given as XML or file): 100, 101, 132 or 217.</summary>
        public ConsultaMDFeResposta Consultar(string eChaveOuMDFe, bool extrairEventos = false)
        {
            string chave = eChaveOuMDFe.TrimStart().StartsWith("<") ? Chave(XElement.Parse(eChaveOuMDFe)) : File.Exists(eChaveOuMDFe) ? Chave(XElement.Load(eChaveOuMDFe)) : Sefaz.Digitos(eChaveOuMDFe);
            XElement reg = Sefaz.Registro(chave);
            if (reg == null || (string)reg.Attribute("modelo") != "58")
            {
                return new ConsultaMDFeResposta { CStat = 217, XMotivo = "Rejeição: MDF-e não consta na base de dados da SEFAZ" };
            }
            string st = (string)reg.Attribute("cStat");
            return new ConsultaMDFeResposta
            {
                CStat = int.Parse(st), NProt = (string)reg.Attribute("nProt"),
                XMotivo = st == "101" ? "Cancelamento de MDF-e homologado" : st == "132" ? "Encerramento de MDF-e homologado" : "Autorizado o uso do MDF-e"
            };
        }

        /// <summary>The cancellation event on the key (135), or the authority's refusal.</summary>
        public CancelamentoMDFeResposta Cancelar(string eChave, string eJustificativa, string eCNPJCPF, int aLote)
        {
            var (cStat, xMotivo, nProt) = (eJustificativa ?? "").Trim().Length < 15
                ? (999, "Rejeição: Justificativa deve ter ao menos 15 caracteres", "")
                : Sefaz.Evento(eChave, "110111", 1, eCNPJCPF, new XElement("xJust", eJustificativa));
            return new CancelamentoMDFeResposta { CStat = cStat, XMotivo = xMotivo, nProt = nProt, DhRecbto = DateTime.Now };
        }

        /// <summary>Sends the events loaded (closing 110112, driver 110114): each is recorded on its key (135) or refused.</summary>
        public EventoResposta EnviarEvento(int aLote)
        {
            var ret = new EventoResposta();
            foreach (EventoMDFeBase e in eventos)
            {
                XElement det = e is EventoEncerramento enc ? new XElement("encerramento", new XAttribute("dtEnc", enc.dtEnc.ToString("yyyy-MM-dd")), new XAttribute("cUF", enc.cUF), new XAttribute("cMun", enc.cMun), new XAttribute("nProt", enc.nProt ?? ""))
                    : e is EventoIncCondutor cond ? new XElement("condutor", new XAttribute("xNome", cond.xNome ?? ""), new XAttribute("CPF", Sefaz.Digitos(cond.CPF)))
                    : new XElement("detalhe");
                (int cStat, string xMotivo, string nProt) r;
                XElement reg = Sefaz.Registro(e.chMDFe);
                if (reg != null && (string)reg.Attribute("modelo") != "58")
                {
                    r = (236, "Rejeição: Chave de Acesso não é de um MDF-e", "");
                }
                else if (e is EventoEncerramento ec && reg != null && ec.nProt != (string)reg.Attribute("nProt"))
                {
                    r = (222, "Rejeição: Protocolo de Autorização de Uso difere do cadastrado", "");
                }
                else if (e is EventoIncCondutor ci && Sefaz.Digitos(ci.CPF).Length != 11)
                {
                    r = (999, "Rejeição: CPF do condutor inválido", "");
                }
                else
                {
                    r = Sefaz.Evento(e.chMDFe, e.TipoEvento, e.nSeqEvento, e.CNPJ, det);
                }
                ret.Items.Add(new EventoItemResposta { CStat = r.cStat, XMotivo = r.xMotivo, nProt = r.nProt, dhRegEvento = DateTime.Now });
            }
            return ret;
        }

        /// <summary>The DAMDFE of each manifest loaded, as a plain PDF: &lt;key&gt;-mdfe.pdf in PathMDFe.</summary>
        public void Imprimir(string cImpressora = "", int nNumCopias = 1, string cProtocolo = "", bool? bMostrarPreview = null)
        {
            foreach (XElement m in manifestos)
            {
                MDFeXml.Damdfe(m, PdfDe(m), cProtocolo);
            }
        }

        string PdfDe(XElement m) => Path.Combine(string.IsNullOrEmpty(Config.PathMDFe) ? Path.GetTempPath() : Config.PathMDFe, Chave(m) + "-mdfe.pdf");
    }

    public class MDFeConfig : DFeConfig<ACBrMDFe>
    {
        public int VersaoDF;
        public string PathMDFe;
        public readonly DAMDFeConfig DAMDFe = new DAMDFeConfig();
    }

    public class DAMDFeConfig
    {
        public int TipoDAMDFe;
        public bool MostraSetup, MostraPreview, MostraStatus, ExpandeLogoMarca;
        public string PathLogo;
    }

    public class Manifesto
    {
        public readonly IdeMDFe Identificacao = new IdeMDFe();
        public readonly EmitMDFe Emitente = new EmitMDFe();
        public readonly ProdPredMDFe ProdPred = new ProdPredMDFe();
        public readonly InfDocMDFe InfDoc = new InfDocMDFe();
        public readonly TotalMDFe Tot = new TotalMDFe();
        public ModalRodoMDFe Modal;
        public readonly List<InfMunCarregaMDFe> InfMunCarrega = new List<InfMunCarregaMDFe>();
        public readonly List<InfPercurso> InfPercurso = new List<InfPercurso>();
        public readonly List<SeguroMDFe> Seg = new List<SeguroMDFe>();
        public readonly List<LacreMDFe> Lacres = new List<LacreMDFe>();
    }

    public class InfMDFe { public string Versao { get; set; } }

    public class IdeMDFe
    {
        public int cUF, tpEmit, tpTransp, mod, serie, nMDF;
        public string cMDF;
        public int modal;
        // The emission as the program writes it (yyyy-MM-ddTHH:mm:ss and the offset).
        public string dhEmi;
        public int tpEmis, procEmi;
        public string verProc, UFIni, UFFim;
    }

    public class EmitMDFe
    {
        public string CNPJCPF, IE, xNome, xFant, xLgr, nro, xCpl, xBairro;
        public int cMun;
        public string xMun, CEP, UF, fone, email;
    }

    public class LocalMDFe { public string CEP { get; set; } }

    public class ProdPredMDFe
    {
        public string tpCarga, xProd, cEAN, NCM;
        public readonly LocalMDFe InfLocalCarrega = new LocalMDFe();
        public readonly LocalMDFe InfLocalDescarrega = new LocalMDFe();
    }

    public class InfMunCarregaMDFe
    {
        public int cMunCarrega;
        public string xMunCarrega;
    }

    public class InfPercurso { public string UFPer { get; set; } }
    public class LacreMDFe { public string nLacre { get; set; } }
    public class AverbacaoMDFe { public string nAver { get; set; } }

    public class InfDocMDFe
    {
        public readonly List<InfMunDescargaMDFe> infMunDescarga = new List<InfMunDescargaMDFe>();
    }

    public class InfMunDescargaMDFe
    {
        public int cMunDescarga;
        public string xMunDescarga;
        public readonly List<InfNFeMDFe> InfNFe = new List<InfNFeMDFe>();
    }

    public class InfNFeMDFe
    {
        public string chNFe;
        public readonly List<InfUnidTranspMDFe> InfUnidTransp = new List<InfUnidTranspMDFe>();
    }

    public class InfUnidTranspMDFe
    {
        public string idUnidTransp;
        public int tpUnidTransp;
        public readonly List<LacreMDFe> lacUnidTransp = new List<LacreMDFe>();
        public readonly List<InfUnidCargaMDFe> infUnidCarga = new List<InfUnidCargaMDFe>();
    }

    public class InfUnidCargaMDFe
    {
        public string idUnidCarga;
        public int tpUnidCarga;
        public readonly List<LacreMDFe> lacUnidCarga = new List<LacreMDFe>();
    }

    public class SeguroMDFe
    {
        public int respSeg;
        public string CNPJCPF, xSeg, CNPJ, nApol;
        public readonly List<AverbacaoMDFe> Averb = new List<AverbacaoMDFe>();
    }

    public class TotalMDFe
    {
        public int qNFe, qCTe;
        public decimal vCarga;
        public string cUnid;
        public decimal qCarga;
    }

    public class ModalRodoMDFe
    {
        public readonly InfANTTMDFe InfANTT = new InfANTTMDFe();
        public readonly VeicTracaoMDFe VeicTracao = new VeicTracaoMDFe();
        public readonly List<ReboqueMDFe> Reboque = new List<ReboqueMDFe>();
    }

    public class InfANTTMDFe
    {
        public string RNTRC;
        public readonly List<InfCIOTMDFe> InfCIOT = new List<InfCIOTMDFe>();
        public readonly ValePedMDFe valePed = new ValePedMDFe();
        public readonly List<InfContratanteMDFe> InfContratante = new List<InfContratanteMDFe>();
    }

    public class InfCIOTMDFe
    {
        public string CIOT, CNPJCPF;
    }

    public class ValePedMDFe { public List<DispMDFe> disp { get; } = new List<DispMDFe>(); }

    public class DispMDFe
    {
        public string CNPJForn, CNPJPg, nCompra;
        public decimal vValePed;
    }

    public class InfContratanteMDFe
    {
        public string CNPJCPF, xNome;
    }

    public class ProprietarioMDFe
    {
        public string CNPJCPF, RNTRC, xNome, IE, UFProp;
        public int tpProp;
    }

    public class CondutorMDFe
    {
        public string xNome, CPF;
    }

    // The tractor and the trailers share these members.
    public class VeiculoMDFe
    {
        public string cInt, placa, RENAVAM;
        public int tara, capKG, capM3;
        public string tpCar, UF;
    }

    public class ReboqueMDFe : VeiculoMDFe { }

    public class VeicTracaoMDFe : VeiculoMDFe
    {
        public string tpRod;
        public readonly ProprietarioMDFe Proprietario = new ProprietarioMDFe();
        public readonly List<CondutorMDFe> Condutor = new List<CondutorMDFe>();
    }

    // Events: what every MDF-e event carries, then what each one adds. ToString gives the event
    // as INI text ([EVENTO001] with its fields), the form CarregarEventoINI reads back.
    public class EventoMDFeBase
    {
        public string chMDFe, CNPJ;
        public int cOrgao;
        public DateTime dhEvento;
        public int nSeqEvento;

        internal virtual string TipoEvento => "";

        protected virtual IEnumerable<(string, string)> Campos() { yield break; }

        public override string ToString()
        {
            var sb = new StringBuilder("[EVENTO]\nidLote=1\n[EVENTO001]\n");
            sb.Append("tpEvento=").Append(TipoEvento).Append('\n');
            sb.Append("chMDFe=").Append(chMDFe).Append('\n');
            sb.Append("cOrgao=").Append(cOrgao).Append('\n');
            sb.Append("CNPJ=").Append(CNPJ).Append('\n');
            sb.Append("dhEvento=").Append(dhEvento.ToString(Sefaz.DataHora)).Append('\n');
            sb.Append("nSeqEvento=").Append(nSeqEvento).Append('\n');
            foreach (var (k, v) in Campos())
            {
                sb.Append(k).Append('=').Append(v).Append('\n');
            }
            return sb.ToString();
        }

        internal static EventoMDFeBase DoIni(string ini)
        {
            ACBrIniSection s = ACBrIniFile.Parse(ini).FirstOrDefault(x => x.Name.StartsWith("EVENTO0", StringComparison.OrdinalIgnoreCase))
                ?? throw new InvalidOperationException("Evento sem a seção [EVENTO001].");
            string V(string k) => s.TryGetValue(k, out string v) ? v : "";
            EventoMDFeBase e;
            switch (V("tpEvento"))
            {
                case "110112":
                    e = new EventoEncerramento { nProt = V("nProt"), dtEnc = DateTime.Parse(V("dtEnc"), CultureInfo.InvariantCulture), cUF = int.Parse("0" + V("cUF")), cMun = int.Parse("0" + V("cMun")) };
                    break;
                case "110114":
                    e = new EventoIncCondutor { xNome = V("xNome"), CPF = V("CPF") };
                    break;
                default:
                    throw new InvalidOperationException("Evento não suportado: " + V("tpEvento"));
            }
            e.chMDFe = V("chMDFe");
            e.CNPJ = V("CNPJCPF") != "" ? V("CNPJCPF") : V("CNPJ");
            e.cOrgao = int.Parse("0" + V("cOrgao"));
            e.dhEvento = DateTime.TryParse(V("dhEvento"), CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d) ? d : DateTime.Now;
            e.nSeqEvento = int.Parse("0" + V("nSeqEvento"));
            return e;
        }
    }

    public class EventoEncerramento : EventoMDFeBase
    {
        public string nProt;
        public DateTime dtEnc;
        public int cUF, cMun;

        internal override string TipoEvento => "110112";

        protected override IEnumerable<(string, string)> Campos()
        {
            yield return ("nProt", nProt);
            yield return ("dtEnc", dtEnc.ToString("yyyy-MM-dd"));
            yield return ("cUF", cUF.ToString());
            yield return ("cMun", cMun.ToString());
        }
    }

    public class EventoIncCondutor : EventoMDFeBase
    {
        public string xNome, CPF;

        internal override string TipoEvento => "110114";

        protected override IEnumerable<(string, string)> Campos()
        {
            yield return ("xNome", xNome);
            yield return ("CPF", CPF);
        }
    }

    // Answers.
    public class EventoItemResposta
    {
        public int CStat;
        public string XMotivo, nProt;
        public DateTime dhRegEvento;
    }

    public class EventoResposta
    {
        public readonly List<EventoItemResposta> Items = new List<EventoItemResposta>();
    }

    public class ConsultaMDFeResposta
    {
        public int CStat;
        public string XMotivo, NProt;
    }

    public class CancelamentoMDFeResposta
    {
        public int CStat;
        public string XMotivo, nProt;
        public DateTime DhRecbto;
    }

    /// <summary>The MDF-e XML of a manifest (layout 3.00, road modal), its checks and its DAMDFE.</summary>
    static class MDFeXml
    {
        static readonly XNamespace ns = ACBrMDFe.ns;
        static XElement E(string nome, object v) => v == null || v is string s && s == "" ? null : new XElement(ns + nome, Sefaz.Texto(v));
        static XElement G(string nome, object g, params string[] fora) => new XElement(ns + nome, Sefaz.Campos(ns, g, fora));

        static XElement Doc(string cnpjcpf)
        {
            string d = Sefaz.Digitos(cnpjcpf);
            return d == "" ? null : new XElement(ns + (d.Length == 11 ? "CPF" : "CNPJ"), d);
        }

        public static XElement Gerar(Manifesto m, TipoAmbiente ambiente)
        {
            IdeMDFe ide = m.Identificacao;
            DateTimeOffset emissao = DateTimeOffset.TryParse(ide.dhEmi, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTimeOffset d) ? d : DateTimeOffset.Now;
            int cMDF = int.Parse("0" + Sefaz.Digitos(ide.cMDF));
            string chave = Sefaz.GerarChave(ide.cUF, cMDF, 58, ide.serie, ide.nMDF, ide.tpEmis + 1, emissao.DateTime, m.Emitente.CNPJCPF);
            var x = new XElement(ns + "ide", E("cUF", ide.cUF.ToString("00")), E("tpAmb", ambiente == TipoAmbiente.taProducao ? "1" : "2"), E("tpEmit", ide.tpEmit),
                ide.tpTransp > 0 ? E("tpTransp", ide.tpTransp) : null, E("mod", 58), E("serie", ide.serie), E("nMDF", ide.nMDF), E("cMDF", cMDF.ToString("00000000")),
                E("cDV", chave.Substring(43)), E("modal", ide.modal == 0 ? 1 : ide.modal), E("dhEmi", emissao.ToString(Sefaz.DataHora)), E("tpEmis", ide.tpEmis + 1),
                E("procEmi", ide.procEmi), E("verProc", ide.verProc), E("UFIni", ide.UFIni), E("UFFim", ide.UFFim));
            foreach (InfMunCarregaMDFe c in m.InfMunCarrega) x.Add(new XElement(ns + "infMunCarrega", E("cMunCarrega", c.cMunCarrega), E("xMunCarrega", c.xMunCarrega)));
            foreach (InfPercurso p in m.InfPercurso) x.Add(new XElement(ns + "infPercurso", E("UFPer", p.UFPer)));
            EmitMDFe em = m.Emitente;
            var emit = new XElement(ns + "emit", Doc(em.CNPJCPF), E("IE", em.IE), E("xNome", em.xNome), E("xFant", em.xFant),
                new XElement(ns + "enderEmit", E("xLgr", em.xLgr), E("nro", em.nro), E("xCpl", em.xCpl), E("xBairro", em.xBairro), E("cMun", em.cMun), E("xMun", em.xMun),
                    E("CEP", Sefaz.Digitos(em.CEP)), E("UF", em.UF), E("fone", Sefaz.Digitos(em.fone)), E("email", em.email)));
            var rodo = new XElement(ns + "rodo");
            ModalRodoMDFe md = m.Modal ?? new ModalRodoMDFe();
            InfANTTMDFe antt = md.InfANTT;
            var infANTT = new XElement(ns + "infANTT", E("RNTRC", antt.RNTRC));
            foreach (InfCIOTMDFe c in antt.InfCIOT) infANTT.Add(new XElement(ns + "infCIOT", E("CIOT", c.CIOT), Doc(c.CNPJCPF)));
            if (antt.valePed.disp.Count > 0) infANTT.Add(new XElement(ns + "valePed", antt.valePed.disp.Select(p => new XElement(ns + "disp", E("CNPJForn", Sefaz.Digitos(p.CNPJForn)), E("CNPJPg", Sefaz.Digitos(p.CNPJPg)), E("nCompra", p.nCompra), E("vValePed", p.vValePed)))));
            foreach (InfContratanteMDFe c in antt.InfContratante) infANTT.Add(new XElement(ns + "infContratante", E("xNome", c.xNome), Doc(c.CNPJCPF)));
            if (infANTT.HasElements) rodo.Add(infANTT);
            VeicTracaoMDFe v = md.VeicTracao;
            var veic = new XElement(ns + "veicTracao", E("cInt", v.cInt), E("placa", v.placa), E("RENAVAM", v.RENAVAM), E("tara", v.tara), E("capKG", v.capKG), E("capM3", v.capM3));
            ProprietarioMDFe pr = v.Proprietario;
            if (!string.IsNullOrEmpty(pr.CNPJCPF)) veic.Add(new XElement(ns + "prop", Doc(pr.CNPJCPF), E("RNTRC", pr.RNTRC), E("xNome", pr.xNome), E("IE", pr.IE), E("UF", pr.UFProp), E("tpProp", pr.tpProp)));
            foreach (CondutorMDFe c in v.Condutor) veic.Add(new XElement(ns + "condutor", E("xNome", c.xNome), E("CPF", Sefaz.Digitos(c.CPF))));
            veic.Add(E("tpRod", v.tpRod), E("tpCar", v.tpCar), E("UF", v.UF));
            rodo.Add(veic);
            foreach (ReboqueMDFe r in md.Reboque) rodo.Add(new XElement(ns + "veicReboque", E("cInt", r.cInt), E("placa", r.placa), E("RENAVAM", r.RENAVAM), E("tara", r.tara), E("capKG", r.capKG), E("capM3", r.capM3), E("tpCar", r.tpCar), E("UF", r.UF)));
            var infDoc = new XElement(ns + "infDoc");
            foreach (InfMunDescargaMDFe mu in m.InfDoc.infMunDescarga)
            {
                var desc = new XElement(ns + "infMunDescarga", E("cMunDescarga", mu.cMunDescarga), E("xMunDescarga", mu.xMunDescarga));
                foreach (InfNFeMDFe n in mu.InfNFe)
                {
                    var nfe = new XElement(ns + "infNFe", E("chNFe", Sefaz.Digitos(n.chNFe)));
                    foreach (InfUnidTranspMDFe u in n.InfUnidTransp)
                    {
                        nfe.Add(new XElement(ns + "infUnidTransp", E("tpUnidTransp", u.tpUnidTransp), E("idUnidTransp", u.idUnidTransp),
                            u.lacUnidTransp.Select(l => new XElement(ns + "lacUnidTransp", E("nLacre", l.nLacre))),
                            u.infUnidCarga.Select(c => new XElement(ns + "infUnidCarga", E("tpUnidCarga", c.tpUnidCarga), E("idUnidCarga", c.idUnidCarga), c.lacUnidCarga.Select(l => new XElement(ns + "lacUnidCarga", E("nLacre", l.nLacre)))))));
                    }
                    desc.Add(nfe);
                }
                infDoc.Add(desc);
            }
            var inf = new XElement(ns + "infMDFe", new XAttribute("versao", "3.00"), new XAttribute("Id", "MDFe" + chave), x, emit,
                new XElement(ns + "infModal", new XAttribute("versaoModal", "3.00"), rodo), infDoc);
            foreach (SeguroMDFe s in m.Seg)
            {
                inf.Add(new XElement(ns + "seg", new XElement(ns + "infResp", E("respSeg", s.respSeg), Doc(s.CNPJCPF)), new XElement(ns + "infSeg", E("xSeg", s.xSeg), E("CNPJ", Sefaz.Digitos(s.CNPJ))),
                    E("nApol", s.nApol), s.Averb.Where(a => !string.IsNullOrEmpty(a.nAver)).Select(a => E("nAver", a.nAver))));
            }
            ProdPredMDFe pp = m.ProdPred;
            if (!string.IsNullOrEmpty(pp.xProd))
            {
                var prod = new XElement(ns + "prodPred", E("tpCarga", pp.tpCarga), E("xProd", pp.xProd), E("cEAN", pp.cEAN), E("NCM", pp.NCM));
                if (!string.IsNullOrEmpty(pp.InfLocalCarrega.CEP)) prod.Add(new XElement(ns + "infLotacao", new XElement(ns + "infLocalCarrega", E("CEP", pp.InfLocalCarrega.CEP)), new XElement(ns + "infLocalDescarrega", E("CEP", pp.InfLocalDescarrega.CEP))));
                inf.Add(prod);
            }
            TotalMDFe t = m.Tot;
            inf.Add(new XElement(ns + "tot", E("qCTe", t.qCTe), E("qNFe", t.qNFe), E("vCarga", t.vCarga), E("cUnid", t.cUnid), E("qCarga", t.qCarga.ToString("0.0000", CultureInfo.InvariantCulture))));
            foreach (LacreMDFe l in m.Lacres) inf.Add(new XElement(ns + "lacres", E("nLacre", l.nLacre)));
            return new XElement(ns + "MDFe", inf);
        }

        static readonly (string grupo, string[] campos)[] obrigatorios =
        {
            ("ide", new[] { "cUF", "tpAmb", "tpEmit", "mod", "serie", "nMDF", "cMDF", "cDV", "modal", "dhEmi", "tpEmis", "procEmi", "UFIni", "UFFim" }),
            ("emit", new[] { "IE", "xNome" }),
            ("enderEmit", new[] { "xLgr", "nro", "xBairro", "cMun", "xMun", "UF" }),
            ("veicTracao", new[] { "placa", "tara", "tpRod", "tpCar", "UF" }),
            ("tot", new[] { "vCarga", "cUnid", "qCarga" }),
        };

        /// <summary>The required fields a manifest lacks, as "group/field".</summary>
        public static IEnumerable<string> Faltas(XElement m)
        {
            XElement inf = Sefaz.Achar(m, "infMDFe");
            foreach (var (grupo, campos) in obrigatorios)
            {
                XElement g = Sefaz.Achar(inf, grupo);
                foreach (string c in campos.Where(c => g?.Element(ns + c) == null || g.Element(ns + c).Value == ""))
                {
                    yield return grupo + "/" + c;
                }
            }
            if (Sefaz.Achar(inf, "emit")?.Element(ns + "CNPJ") == null && Sefaz.Achar(inf, "emit")?.Element(ns + "CPF") == null) yield return "emit/CNPJ";
            if (!inf.Descendants(ns + "infMunCarrega").Any()) yield return "ide/infMunCarrega";
            if (!inf.Descendants(ns + "infMunDescarga").Any()) yield return "infDoc/infMunDescarga";
            if (!inf.Descendants(ns + "condutor").Any()) yield return "veicTracao/condutor";
        }

        /// <summary>The business rules: NF-e counted in the total, keys with their check digit, states of two letters.</summary>
        public static IEnumerable<string> Regras(XElement m)
        {
            XElement inf = Sefaz.Achar(m, "infMDFe");
            List<string> chaves = inf.Descendants(ns + "chNFe").Select(c => c.Value).ToList();
            if (chaves.Count == 0) yield return "Nenhum documento informado no manifesto";
            if (int.Parse("0" + Sefaz.Valor(Sefaz.Achar(inf, "tot"), "qNFe")) != chaves.Count) yield return "Quantidade de NF-e (qNFe) difere dos documentos informados: " + chaves.Count;
            foreach (string c in chaves.Where(c => c.Length != 44 || Sefaz.DigitoVerificador(c.Substring(0, 43)) != c[43] - '0')) yield return "Chave de NF-e inválida: " + c;
            foreach (string uf in new[] { "UFIni", "UFFim" }.Select(u => Sefaz.Valor(Sefaz.Achar(inf, "ide"), u)).Where(u => u.Length != 2)) yield return "UF inválida: " + uf;
            if (inf.Descendants(ns + "condutor").Any(c => Sefaz.Valor(c, "CPF").Length != 11)) yield return "CPF do condutor inválido";
        }

        public static void Damdfe(XElement m, string arquivo, string protocolo)
        {
            XElement emit = Sefaz.Achar(m, "emit"), veic = Sefaz.Achar(m, "veicTracao"), tot = Sefaz.Achar(m, "tot");
            XElement prot = Sefaz.Achar(m, "protMDFe");
            var l = new List<string>
            {
                "DAMDFE - Documento Auxiliar de Manifesto Eletronico de Documentos Fiscais", "",
                "Emitente: " + Sefaz.Valor(emit, "xNome") + "  CNPJ " + Sefaz.Valor(emit, "CNPJ") + "  IE " + Sefaz.Valor(emit, "IE"),
                "MDF-e No " + Sefaz.Valor(m, "nMDF") + "  Serie " + Sefaz.Valor(m, "serie") + "  Emissao " + Sefaz.Valor(m, "dhEmi") + "  UF " + Sefaz.Valor(m, "UFIni") + " -> " + Sefaz.Valor(m, "UFFim"),
                "Chave de acesso: " + Sefaz.Digitos((string)Sefaz.Achar(m, "infMDFe").Attribute("Id")),
                prot == null && string.IsNullOrEmpty(protocolo) ? "SEM VALOR FISCAL - manifesto nao autorizado" : "Protocolo de autorizacao: " + (prot != null ? Sefaz.Valor(prot, "nProt") + " " + Sefaz.Valor(prot, "dhRecbto") : protocolo),
                "",
                "Veiculo: " + Sefaz.Valor(veic, "placa") + "  RENAVAM " + Sefaz.Valor(veic, "RENAVAM") + "  UF " + Sefaz.Valor(veic, "UF"),
            };
            l.AddRange(m.Descendants(ns + "condutor").Select(c => "Condutor: " + Sefaz.Valor(c, "xNome") + "  CPF " + Sefaz.Valor(c, "CPF")));
            l.Add("");
            l.AddRange(m.Descendants(ns + "infMunCarrega").Select(c => "Carregamento: " + Sefaz.Valor(c, "xMunCarrega") + " (" + Sefaz.Valor(c, "cMunCarrega") + ")"));
            l.AddRange(m.Descendants(ns + "infPercurso").Select(c => "Percurso: " + Sefaz.Valor(c, "UFPer")));
            foreach (XElement d in m.Descendants(ns + "infMunDescarga"))
            {
                l.Add("Descarregamento: " + Sefaz.Valor(d, "xMunDescarga") + " (" + Sefaz.Valor(d, "cMunDescarga") + ")");
                l.AddRange(d.Elements(ns + "infNFe").Select(n => "  NF-e " + Sefaz.Valor(n, "chNFe")));
            }
            l.AddRange(new[] { "", "Quantidade de NF-e: " + Sefaz.Valor(tot, "qNFe") + "  Peso bruto (kg): " + Sefaz.Valor(tot, "qCarga") + "  Valor da carga: " + Sefaz.Valor(tot, "vCarga") });
            Sefaz.Pdf(arquivo, l);
        }
    }
}
