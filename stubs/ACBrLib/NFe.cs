// Stand-in for the ACBrLib.NFe wrapper (NF-e), which no registry serves: the types and members the
// program calls, doing their work without the ACBr engine. A note the program builds (CarregarNFe)
// or loads (CarregarXML) is kept as NF-e XML of the fields the program set; GerarChave builds the
// access key; Validar and ValidarRegrasdeNegocios refuse a note lacking what its groups require;
// Assinar reads the company's certificate (PFX and PIN) and signs; the authority's services
// (status, send, consult, cancel, events, voiding, distribution) are answered by the stand-in of
// Sefaz.cs; Imprimir writes a plain PDF of the DANFE beside the notes (PathNFe) and EnviarEmail
// mails the XML and that PDF through the configured SMTP server.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ACBrLib.Core;
using ACBrLib.Core.Config;
using ACBrLib.Core.DFe;
using ACBrLib.Core.NFe;

namespace ACBrLib.NFe
{
    public enum TipoEventoNFe
    {
        teCCe = 110110, teCancelamento = 110111, teManifDestConfirmacao = 210200, teManifDestCiencia = 210210,
        teManifDestDesconhecimento = 210220, teManifDestOperNaoRealizada = 210240
    }
    public enum IndEscala { [EnumValue("S")] ieRelevante, [EnumValue("N")] ieNaoRelevante }
    public enum ProcessoEmissao { [EnumValue("0")] peAplicativoContribuinte }
    public enum IndicadorIE { inContribuinte = 1, inIsento = 2, inNaoContribuinte = 9 }

    public class ACBrNFe : ACBrLibHandle
    {
        static readonly XNamespace ns = "http://www.portalfiscal.inf.br/nfe";
        readonly List<XElement> notas = new List<XElement>();
        readonly List<EventoNFeBase> eventos = new List<EventoNFeBase>();

        /// <summary>
        /// Both arguments are ignored here, and the instance starts from NFeConfig's defaults. The
        /// real ACBrLib constructor initializes the native library from the configuration file
        /// eArqConfig, using eChaveCrypt as the key for its encrypted values.
        /// </summary>
        public ACBrNFe(string eArqConfig = "", string eChaveCrypt = "") { }
        public NFeConfig Config { get; } = new NFeConfig();
        public void LimparLista() => notas.Clear();
        public void LimparListaEventos() => eventos.Clear();
        public void CarregarXML(string eArquivoOuXml) => notas.Add(XElement.Parse(eArquivoOuXml.TrimStart().StartsWith("<") ? eArquivoOuXml : File.ReadAllText(eArquivoOuXml)));
        public void CarregarNFe(NotaFiscal nfe) => notas.Add(NFeXml.Gerar(nfe));
        public void CarregarEvento(EventoNFeBase evento) => eventos.Add(evento);

        static string Chave(XElement nota) => Sefaz.Digitos((string)Sefaz.Achar(nota, "infNFe")?.Attribute("Id"));

        public void GravarXml(int aIndex, string eNomeArquivo = "", string ePathArquivo = "")
        {
            string pasta = string.IsNullOrEmpty(ePathArquivo) ? Config.PathNFe : ePathArquivo;
            Directory.CreateDirectory(pasta);
            notas[aIndex].Save(Path.Combine(pasta, string.IsNullOrEmpty(eNomeArquivo) ? Chave(notas[aIndex]) + "-nfe.xml" : eNomeArquivo));
        }

        /// <summary>Signs each note with the certificate of Config.DFe (PFX data and PIN).</summary>
        public void Assinar() => Sefaz.Assinar(notas, "infNFe", Config.DFe);

        /// <summary>Throws with every field a note lacks (the schema's required fields of its groups).</summary>
        public void Validar()
        {
            // Only the fixed list in obrigatorios and a few other checks in NFeXml.Faltas are
            // applied here. The real library validates the XML against the NF-e XSD schemas.
            string erros = string.Join(Environment.NewLine, notas.SelectMany(NFeXml.Faltas));
            if (erros != "")
            {
                throw new InvalidOperationException("Falha na validação dos dados da nota:" + Environment.NewLine + erros);
            }
        }

        /// <summary>The business rules: totals that match the items; empty when all pass.</summary>
        public string ValidarRegrasdeNegocios() => string.Join(Environment.NewLine, notas.SelectMany(NFeXml.Regras));

        public string ObterXml(int aIndex) => notas[aIndex].ToString();

        public string GerarChave(int aCodigoUf, int aCodigoNumerico, int aModelo, int aSerie, int aNumero, int aTpEmi, DateTime aEmissao, string acpfcnpj)
            => Sefaz.GerarChave(aCodigoUf, aCodigoNumerico, aModelo, aSerie, aNumero, aTpEmi, aEmissao, acpfcnpj);

        /// <summary>107 while the web services file the configuration names (IniServicos) is there.</summary>
        public StatusServicoResposta StatusServico() => !string.IsNullOrEmpty(Config.IniServicos) && !File.Exists(Config.IniServicos)
            ? new StatusServicoResposta { CStat = 999, XMotivo = "Arquivo de serviços não encontrado: " + Config.IniServicos }
            : new StatusServicoResposta { CStat = 107, XMotivo = "Serviço em Operação" };

        /// <summary>
        /// Sends the notes loaded: each is authorized (100, protocol, date) unless it lacks a field
        /// (225), its number is already authorized (204) or voided (206). Authorized notes become
        /// nfeProc in the list, saved as &lt;key&gt;-nfe.xml in PathNFe when SalvarArq.
        /// </summary>
        public EnvioRetornoResposta Enviar(int aLote, bool imprimir = false, bool sincrono = false, bool zipado = false)
        {
            // The sincrono and zipado arguments are not used here, so every call gets both an
            // Envio and a Retorno. The real call chooses synchronous or asynchronous sending and
            // compression from these arguments.
            var ret = new EnvioRetornoResposta
            {
                Envio = new EnvioResposta { CStat = 103, XMotivo = "Lote recebido com sucesso", NRec = DateTime.Now.ToString("yyMMddHHmmss") + aLote.ToString("000") },
                Retorno = new RetornoResposta { CStat = 104, XMotivo = "Lote processado" }
            };
            for (int i = 0; i < notas.Count; i++)
            {
                XElement nota = notas[i];
                string chave = Chave(nota);
                var item = new RetornoItemResposta { chDFe = chave };
                string emit = Sefaz.Digitos(Sefaz.Valor(Sefaz.Achar(nota, "emit"), "CNPJ") + Sefaz.Valor(Sefaz.Achar(nota, "emit"), "CPF"));
                int serie = int.Parse("0" + Sefaz.Valor(nota, "serie")), nNF = int.Parse("0" + Sefaz.Valor(nota, "nNF"));
                List<string> faltas = NFeXml.Faltas(nota).Concat(NFeXml.Regras(nota)).ToList();
                if (Sefaz.Achar(nota, "protNFe") != null)
                {
                    continue;
                }
                if (faltas.Count > 0)
                {
                    (item.cStat, item.xMotivo) = (225, "Rejeição: Falha no Schema XML da NFe: " + faltas[0]);
                }
                else if (Sefaz.Registros().Any(r => (string)r.Attribute("modelo") == "55" && (string)r.Attribute("emit") == emit && (int)r.Attribute("serie") == serie && (int)r.Attribute("nNF") == nNF))
                {
                    (item.cStat, item.xMotivo) = (204, "Rejeição: Duplicidade de NF-e");
                }
                else if (Sefaz.Inutilizadas().Any(r => (string)r.Attribute("modelo") == "55" && (string)r.Attribute("CNPJ") == emit && (int)r.Attribute("serie") == serie && (int)r.Attribute("ini") <= nNF && nNF <= (int)r.Attribute("fim")))
                {
                    (item.cStat, item.xMotivo) = (206, "Rejeição: NF-e já está inutilizada na Base de dados da SEFAZ");
                }
                else
                {
                    (item.cStat, item.xMotivo, item.nProt) = (100, "Autorizado o uso da NF-e", Sefaz.Protocolo(chave));
                    string dh = DateTime.Now.ToString(Sefaz.DataHora);
                    XElement proc = new XElement(ns + "nfeProc", new XAttribute("versao", "4.00"), nota,
                        new XElement(ns + "protNFe", new XAttribute("versao", "4.00"), new XElement(ns + "infProt",
                            new XElement(ns + "tpAmb", Sefaz.Valor(nota, "tpAmb")), new XElement(ns + "chNFe", chave), new XElement(ns + "dhRecbto", dh),
                            new XElement(ns + "nProt", item.nProt), new XElement(ns + "cStat", 100), new XElement(ns + "xMotivo", item.xMotivo))));
                    notas[i] = proc;
                    if (Config.SalvarArq && !string.IsNullOrEmpty(Config.PathNFe))
                    {
                        Directory.CreateDirectory(Config.PathNFe);
                        proc.Save(Path.Combine(Config.PathNFe, chave + "-nfe.xml"));
                    }
                    XElement dest = Sefaz.Achar(nota, "dest");
                    Sefaz.Gravar(new XElement("registro", new XAttribute("chave", chave), new XAttribute("modelo", "55"), new XAttribute("emit", emit),
                        new XAttribute("dest", Sefaz.Digitos(Sefaz.Valor(dest, "CNPJ") + Sefaz.Valor(dest, "CPF"))), new XAttribute("serie", serie), new XAttribute("nNF", nNF),
                        new XAttribute("cStat", "100"), new XAttribute("nProt", item.nProt), new XAttribute("dhRecbto", dh), new XAttribute("nsu", Sefaz.ProximoNSU()),
                        new XElement("doc", proc)));
                }
                ret.Retorno.Items.Add(item);
            }
            if (imprimir)
            {
                Imprimir();
            }
            return ret;
        }

        /// <summary>The state of a key (or of the note given as XML or file): 100, 101 or 217.</summary>
        public ConsultaNFeResposta Consultar(string eChaveOuNFe, bool extrairEventos = false)
        {
            // extrairEventos is not used here. With the real library it asks for the events in the
            // answer to be extracted as well.
            string chave = eChaveOuNFe.TrimStart().StartsWith("<") ? Chave(XElement.Parse(eChaveOuNFe)) : File.Exists(eChaveOuNFe) ? Chave(XElement.Load(eChaveOuNFe)) : Sefaz.Digitos(eChaveOuNFe);
            XElement reg = Sefaz.Registro(chave);
            var r = reg == null ? new ConsultaNFeResposta { CStat = 217, XMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ" }
                : new ConsultaNFeResposta { CStat = (int)reg.Attribute("cStat"), NProt = (string)reg.Attribute("nProt"), XMotivo = (string)reg.Attribute("cStat") == "101" ? "Cancelamento de NF-e homologado" : "Autorizado o uso da NF-e" };
            r.Resposta = "[Consulta]\nCStat=" + r.CStat + "\nXMotivo=" + r.XMotivo + "\nchNFe=" + chave + "\nnProt=" + r.NProt + "\n";
            return r;
        }

        /// <summary>The cancellation event on the key; the answer as INI text ([Cancelamento]).</summary>
        public CancelamentoNFeResposta Cancelar(string eChave, string eJustificativa, string eCNPJ, int aLote)
        {
            // aLote is not used here. The real call sends the cancellation inside a batch with
            // this number.
            var (cStat, xMotivo, nProt) = Sefaz.Evento(eChave, "110111", 1, eCNPJ, new XElement("xJust", eJustificativa));
            return new CancelamentoNFeResposta
            {
                Resposta = "[Cancelamento]\nCStat=" + cStat + "\nXMotivo=" + xMotivo + "\nchNFe=" + Sefaz.Digitos(eChave) + "\nnProt=" + nProt + "\nDhRecbto=" + DateTime.Now.ToString(CultureInfo.CurrentCulture) + "\n"
            };
        }

        /// <summary>Records the range, unless it holds a number already authorized (241) or voided (563).</summary>
        public InutilizarNFeResposta Inutilizar(string acnpj, string aJustificativa, int ano, int modelo, int serie, int numeroInicial, int numeroFinal)
        {
            string cnpj = Sefaz.Digitos(acnpj);
            if (numeroFinal < numeroInicial || (aJustificativa ?? "").Trim().Length < 15)
            {
                return new InutilizarNFeResposta { CStat = 999, XMotivo = "Rejeição: Faixa de numeração ou justificativa inválida" };
            }
            if (Sefaz.Registros().Any(r => (string)r.Attribute("modelo") == modelo.ToString() && (string)r.Attribute("emit") == cnpj && (int)r.Attribute("serie") == serie && numeroInicial <= (int)r.Attribute("nNF") && (int)r.Attribute("nNF") <= numeroFinal))
            {
                return new InutilizarNFeResposta { CStat = 241, XMotivo = "Rejeição: Um número da faixa já foi utilizado" };
            }
            if (Sefaz.Inutilizadas().Any(r => (string)r.Attribute("modelo") == modelo.ToString() && (string)r.Attribute("CNPJ") == cnpj && (int)r.Attribute("serie") == serie && numeroInicial <= (int)r.Attribute("fim") && (int)r.Attribute("ini") <= numeroFinal))
            {
                return new InutilizarNFeResposta { CStat = 563, XMotivo = "Rejeição: Já existe pedido de Inutilização com a mesma faixa de inutilização" };
            }
            string id = cnpj + "-" + modelo + "-" + serie + "-" + numeroInicial + "-" + numeroFinal;
            var inut = new XElement(ns + "procInutNFe", new XElement(ns + "infInut", new XElement(ns + "ano", ano), new XElement(ns + "CNPJ", cnpj), new XElement(ns + "mod", modelo),
                new XElement(ns + "serie", serie), new XElement(ns + "nNFIni", numeroInicial), new XElement(ns + "nNFFin", numeroFinal), new XElement(ns + "xJust", aJustificativa),
                new XElement(ns + "cStat", 102), new XElement(ns + "nProt", Sefaz.Protocolo("1")), new XElement(ns + "dhRecbto", DateTime.Now.ToString(Sefaz.DataHora))));
            new XElement("inutilizacao", new XAttribute("modelo", modelo), new XAttribute("CNPJ", cnpj), new XAttribute("serie", serie),
                new XAttribute("ini", numeroInicial), new XAttribute("fim", numeroFinal), inut).Save(Path.Combine(Sefaz.Pasta, "inut", id + ".xml"));
            string pasta = string.IsNullOrEmpty(Config.PathInu) ? Path.GetTempPath() : Config.PathInu;
            Directory.CreateDirectory(pasta);
            string arquivo = Path.Combine(pasta, id + "-procInutNFe.xml");
            inut.Save(arquivo);
            return new InutilizarNFeResposta { CStat = 102, XMotivo = "Inutilização de número homologado", NomeArquivo = arquivo };
        }

        /// <summary>Registers the events loaded (cancellation, CC-e, the recipient's manifest).</summary>
        public EventoResposta EnviarEvento(int aLote)
        {
            // aLote is not used here. The real call sends the loaded events as one batch with this
            // number.
            var ret = new EventoResposta { CStat = 128, XMotivo = "Lote de Evento Processado" };
            foreach (EventoNFeBase e in eventos)
            {
                XElement det = e is EventoCCe cc ? new XElement("xCorrecao", cc.xCorrecao) : e is EventoCancelamento ca ? new XElement("xJust", ca.xJust)
                    : e is EventoManifDestOperNaoRealizada mn ? new XElement("xJust", mn.xJust) : new XElement("detalhe");
                XElement reg = Sefaz.Registro(e.chNFe);
                (int cStat, string xMotivo, string nProt) r = reg != null && ((int)e.tpEvento / 10000 == 21) && (string)reg.Attribute("dest") != Sefaz.Digitos(e.CNPJ)
                    ? (594, "Rejeição: O número de sequencia do evento informado é maior que o permitido", "")
                    : Sefaz.Evento(e.chNFe, ((int)e.tpEvento).ToString(), e.nSeqEvento, e.CNPJ, det);
                if (r.cStat == 594) r.xMotivo = "Rejeição: CNPJ do autor do evento não é o destinatário da NF-e";
                var item = new EventoItemResposta { CStat = r.cStat, XMotivo = r.xMotivo, nProt = r.nProt, nSeqEvento = e.nSeqEvento, dhRegEvento = DateTime.Now };
                item.XML = new XElement(ns + "procEventoNFe", new XElement(ns + "evento", new XElement(ns + "infEvento", new XElement(ns + "chNFe", Sefaz.Digitos(e.chNFe)),
                    new XElement(ns + "tpEvento", (int)e.tpEvento), new XElement(ns + "nSeqEvento", e.nSeqEvento), new XElement(ns + "dhEvento", e.dhEvento.ToString(Sefaz.DataHora)),
                    new XElement(ns + "detEvento", new XElement(ns + det.Name.LocalName, det.Value)))),
                    new XElement(ns + "retEvento", new XElement(ns + "infEvento", new XElement(ns + "cStat", r.cStat), new XElement(ns + "xMotivo", r.xMotivo), new XElement(ns + "nProt", r.nProt)))).ToString();
                ret.Items.Add(item);
            }
            return ret;
        }

        /// <summary>The documents addressed to the CNPJ after the NSU (summaries and their events): 138, or 137.</summary>
        public DistribuicaoDFeResposta<TipoEventoNFe> DistribuicaoDFe(int acUFAutor, string eCnpjcpf, string eultNsu, string eArquivoOuXml)
        {
            // acUFAutor and eArquivoOuXml are not used here. The real call sends acUFAutor as the
            // author's state code in the distribution request.
            string cnpj = Sefaz.Digitos(eCnpjcpf);
            long ult = long.Parse("0" + Sefaz.Digitos(eultNsu));
            var ret = new DistribuicaoDFeResposta<TipoEventoNFe> { maxNSU = Sefaz.UltimoNSU().ToString("000000000000000") };
            long ultimo = ult;
            foreach (XElement reg in Sefaz.Registros().Where(r => (string)r.Attribute("dest") == cnpj && (string)r.Attribute("modelo") == "55"))
            {
                if ((long)reg.Attribute("nsu") > ult)
                {
                    ret.ResDFeResposta.Add(Resumo(reg));
                    ultimo = Math.Max(ultimo, (long)reg.Attribute("nsu"));
                }
                foreach (XElement ev in reg.Elements("evento").Where(x => (long)x.Attribute("nsu") > ult))
                {
                    ret.ResEveResposta.Add(new ResEveResposta<TipoEventoNFe>
                    {
                        chDFe = (string)reg.Attribute("chave"), NSU = ((long)ev.Attribute("nsu")).ToString("000000000000000"), nProt = (string)ev.Attribute("nProt"),
                        tpEvento = (TipoEventoNFe)(int)ev.Attribute("tpEvento"), dhEvento = DateTime.Parse((string)ev.Attribute("dhRegEvento")), XML = ev.ToString()
                    });
                    ultimo = Math.Max(ultimo, (long)ev.Attribute("nsu"));
                }
            }
            ret.ultNSU = ultimo.ToString("000000000000000");
            (ret.CStat, ret.XMotivo) = ret.ResDFeResposta.Count + ret.ResEveResposta.Count > 0 ? (138, "Documento localizado") : (137, "Nenhum documento localizado");
            return ret;
        }

        /// <summary>The whole document of the key when the CNPJ issued it or receives it: 138, else 217/641.</summary>
        public DistribuicaoDFeResposta<TipoEventoNFe> DistribuicaoDFePorChave(int acUFAutor, string eCnpjcpf, string echNFe)
        {
            XElement reg = Sefaz.Registro(echNFe);
            string cnpj = Sefaz.Digitos(eCnpjcpf);
            var ret = new DistribuicaoDFeResposta<TipoEventoNFe> { ultNSU = "000000000000000", maxNSU = Sefaz.UltimoNSU().ToString("000000000000000") };
            if (reg == null)
            {
                (ret.CStat, ret.XMotivo) = (217, "Rejeição: NF-e não consta na base de dados da SEFAZ");
            }
            else if ((string)reg.Attribute("dest") != cnpj && (string)reg.Attribute("emit") != cnpj)
            {
                (ret.CStat, ret.XMotivo) = (641, "Rejeição: Consumo indevido: o CNPJ não é parte do documento");
            }
            else
            {
                ResDFeResposta r = Resumo(reg);
                r.XML = reg.Element("doc").Elements().First().ToString();
                // The file's name; the caller writes it in the folder of its choice.
                r.Arquivo = r.chDFe + "-NFe.xml";
                ret.ResDFeResposta.Add(r);
                (ret.CStat, ret.XMotivo) = (138, "Documento localizado");
            }
            return ret;
        }

        static ResDFeResposta Resumo(XElement reg)
        {
            XElement doc = reg.Element("doc"), emit = Sefaz.Achar(doc, "emit");
            var r = new ResDFeResposta
            {
                chDFe = (string)reg.Attribute("chave"), NSU = ((long)reg.Attribute("nsu")).ToString("000000000000000"), nProt = (string)reg.Attribute("nProt"),
                CNPJCPF = Sefaz.Valor(emit, "CNPJ") + Sefaz.Valor(emit, "CPF"), xNome = Sefaz.Valor(emit, "xNome"),
                dhEmi = DateTime.Parse(Sefaz.Valor(doc, "dhEmi")), vNF = decimal.Parse("0" + Sefaz.Valor(Sefaz.Achar(doc, "ICMSTot"), "vNF"), CultureInfo.InvariantCulture)
            };
            r.XML = new XElement(ns + "resNFe", new XElement(ns + "chNFe", r.chDFe), new XElement(ns + "CNPJ", r.CNPJCPF), new XElement(ns + "xNome", r.xNome),
                new XElement(ns + "dhEmi", Sefaz.Valor(doc, "dhEmi")), new XElement(ns + "vNF", Sefaz.Valor(Sefaz.Achar(doc, "ICMSTot"), "vNF")),
                new XElement(ns + "nProt", r.nProt), new XElement(ns + "cSitNFe", (string)reg.Attribute("cStat") == "101" ? 3 : 1)).ToString();
            return r;
        }

        /// <summary>Writes the DANFE of each note loaded as a plain PDF, &lt;key&gt;-nfe.pdf, beside the notes.</summary>
        public void Imprimir(string cImpressora = "", int nNumCopias = 1, string cProtocolo = "", bool? Preview = null,
            bool? cMarcaDagua = null, bool? bViaConsumidor = null, bool? bSimplificado = null)
        {
            // Every argument is ignored here: printer, copies, protocol, preview, watermark,
            // consumer copy and simplified layout. The result is always one plain PDF file per
            // note. The real call prints the DANFE with these options.
            foreach (XElement nota in notas)
            {
                NFeXml.Danfe(nota, PdfDe(nota));
            }
        }

        string PdfDe(XElement nota) => Path.Combine(string.IsNullOrEmpty(Config.PathNFe) ? Path.GetTempPath() : Config.PathNFe, Chave(nota) + "-nfe.pdf");

        /// <summary>A plain PDF of the event (its key, kind, protocol and text), beside the events.</summary>
        public void ImprimirEvento(string eArquivoXmlNFe, string eArquivoXmlEvento)
        {
            // eArquivoXmlNFe is not used, and the event is written as a plain PDF in PathEvento or
            // the temp folder. The real call prints the event through the DANFE report settings.
            XElement ev = XElement.Parse(eArquivoXmlEvento.TrimStart().StartsWith("<") ? eArquivoXmlEvento : File.ReadAllText(eArquivoXmlEvento));
            string chave = Sefaz.Valor(ev, "chNFe");
            Sefaz.Pdf(Path.Combine(string.IsNullOrEmpty(Config.PathEvento) ? Path.GetTempPath() : Config.PathEvento, chave + "-" + Sefaz.Valor(ev, "tpEvento") + "-evento.pdf"),
                new List<string> { "EVENTO DA NF-E " + Sefaz.Valor(ev, "tpEvento"), "Chave de acesso: " + chave, "Sequência: " + Sefaz.Valor(ev, "nSeqEvento"),
                    "Protocolo: " + Sefaz.Valor(ev, "nProt"), "Data: " + Sefaz.Valor(ev, "dhEvento"), "", Sefaz.Valor(ev, "xCorrecao") + Sefaz.Valor(ev, "xJust") });
        }

        /// <summary>Mails the note of the key (loaded, or the XML or file given) with its XML and, if asked, its DANFE.</summary>
        public void EnviarEmail(string ePara, string eChaveNFe, bool aEnviaPDF, string eAssunto, string eMensagem,
            string[] eCc = null, string[] eAnexos = null)
        {
            XElement nota = notas.FirstOrDefault(n => Chave(n) == Sefaz.Digitos(eChaveNFe))
                ?? XElement.Parse(eChaveNFe.TrimStart().StartsWith("<") ? eChaveNFe : File.ReadAllText(eChaveNFe));
            string xml = Path.Combine(Path.GetTempPath(), Chave(nota) + "-nfe.xml");
            nota.Save(xml);
            var anexos = new List<string> { xml };
            if (aEnviaPDF)
            {
                NFeXml.Danfe(nota, PdfDe(nota));
                anexos.Add(PdfDe(nota));
            }
            Sefaz.Email(Config.Email, ePara, eCc, eAssunto, eMensagem, anexos.Concat(eAnexos ?? new string[0]));
        }
    }

    /// <summary>
    /// ModeloDF, VersaoDF, AtualizarXMLCancelado, SalvarApenasNFeProcessadas, Download and DANFe
    /// are plain fields that no method in this file reads, so setting them changes nothing here. In
    /// the real ACBrLib, each configuration setting is written into the native library and affects
    /// its work.
    /// </summary>
    public class NFeConfig : DFeConfig<ACBrNFe>
    {
        public ModeloNFe ModeloDF;
        public VersaoNFe VersaoDF;
        public bool AtualizarXMLCancelado, SalvarApenasNFeProcessadas;
        public string PathNFe, PathInu;
        public readonly DownloadConfig Download = new DownloadConfig();
        public readonly DANFeConfig DANFe = new DANFeConfig();
    }

    public class DownloadConfig
    {
        public string PathDownload;
        public bool SepararPorNome;
    }

    public class DANFeConfig
    {
        public TipoDANFE TipoDANFE;
        public bool MostraSetup, MostraPreview, MostraStatus, ExpandeLogoMarca, ExibeTotalTributosItem, ImprimeNomeFantasia, QuebraLinhaEmDetalhamentos;
        public string PathLogo;
        public readonly DANFeNFeConfig NFe = new DANFeNFeConfig();
    }

    public class DANFeNFeConfig
    {
        public bool LogoemCima, ExibeDadosDocReferenciados, ImprimeDetalhamentoEspecifico;
        public ImprimeValor ImprimeValor;
    }

    // The note and its groups, named after the NF-e fields (layout 4.00); the program fills most
    // of them through reflection from its dictionary (XML\ACBrNFe.xml).
    public class NotaFiscal
    {
        public readonly IdentificacaoNFe Identificacao = new IdentificacaoNFe();
        public readonly EmitenteNFe Emitente = new EmitenteNFe();
        public readonly DestinatarioNFe Destinatario = new DestinatarioNFe();
        public readonly IntermediadorNFe InfIntermed = new IntermediadorNFe();
        public readonly ExportaNFe Exporta = new ExportaNFe();
        public readonly LocalNFe Entrega = new LocalNFe();
        public readonly LocalNFe Retirada = new LocalNFe();
        public readonly CompraNFe Compra = new CompraNFe();
        public readonly FaturaNFe Fatura = new FaturaNFe();
        public readonly RespTecNFe InfRespTec = new RespTecNFe();
        public readonly TransportadorNFe Transportador = new TransportadorNFe();
        public readonly TotalNFe Total = new TotalNFe();
        public readonly DadosAdicionaisNFe DadosAdicionais = new DadosAdicionaisNFe();
        public readonly List<ProdutoNFe> Produtos = new List<ProdutoNFe>();
        public readonly List<VolumeNFe> Volumes = new List<VolumeNFe>();
        public readonly List<PagamentoNFe> Pagamentos = new List<PagamentoNFe>();
        public readonly List<DuplicataNFe> Duplicatas = new List<DuplicataNFe>();
        public readonly List<AutXML> AutXML = new List<AutXML>();
    }

    public class IdentificacaoNFe
    {
        public int cUF { get; set; }
        public string cNF { get; set; }
        public string natOp { get; set; }
        public ModeloNFe mod { get; set; }
        public int Serie { get; set; }
        public int nNF { get; set; }
        public DateTime dhEmi { get; set; }
        public DateTime dhSaiEnt { get; set; }
        public int tpNF { get; set; }
        public int idDest { get; set; }
        public int cMunFG { get; set; }
        public int tpImp { get; set; }
        public TipoEmissao tpEmis { get; set; }
        public TipoAmbiente tpAmb { get; set; }
        public int finNFe { get; set; }
        public int indFinal { get; set; }
        public int indPres { get; set; }
        public ProcessoEmissao procEmi { get; set; }
        public string verProc { get; set; }
        public List<NFRef> NFref { get; } = new List<NFRef>();
    }

    // The parties and places share the address fields (enderEmit, enderDest, entrega, retirada).
    public class EnderecoNFe
    {
        public string CNPJCPF { get; set; }
        public string xNome { get; set; }
        public string xLgr { get; set; }
        public string nro { get; set; }
        public string xCpl { get; set; }
        public string xBairro { get; set; }
        public int cMun { get; set; }
        public string xMun { get; set; }
        public string UF { get; set; }
        public string CEP { get; set; }
        public int cPais { get; set; }
        public string xPais { get; set; }
        public string fone { get; set; }
    }

    public class EmitenteNFe : EnderecoNFe
    {
        public string xFant { get; set; }
        public string IE { get; set; }
        public string IM { get; set; }
        public int CRT { get; set; }
    }

    public class DestinatarioNFe : EnderecoNFe
    {
        public string idEstrangeiro { get; set; }
        public IndicadorIE indIEDest { get; set; }
        public string IE { get; set; }
        public string email { get; set; }
    }

    public class LocalNFe : EnderecoNFe { }
    public class IntermediadorNFe { public string CNPJ { get; set; } public string idCadIntTran { get; set; } }
    public class ExportaNFe { public string UFSaidaPais { get; set; } public string xLocExporta { get; set; } public string xLocDespacho { get; set; } }
    public class CompraNFe { public string xNEmp { get; set; } public string xPed { get; set; } public string xCont { get; set; } }
    public class FaturaNFe { public string nFat { get; set; } public decimal vOrig { get; set; } public decimal vDesc { get; set; } public decimal vLiq { get; set; } }
    public class RespTecNFe { public string CNPJ { get; set; } public string xContato { get; set; } public string email { get; set; } public string fone { get; set; } }
    public class AutXML { public string CNPJCPF { get; set; } }
    public class MedicamentoNFe { public string cProdANVISA { get; set; } public string xMotivoIsencao { get; set; } public decimal vPMC { get; set; } }

    public class NFRef
    {
        public string refNFe { get; set; }
        public int cUF { get; set; }
        public string AAMM { get; set; }
        public string CNPJ { get; set; }
        public string mod { get; set; }
        public int serie { get; set; }
        public int nNF { get; set; }
    }

    public class VolumeNFe
    {
        public int qVol { get; set; }
        public string esp { get; set; }
        public string marca { get; set; }
        public string nVol { get; set; }
        public decimal pesoL { get; set; }
        public decimal pesoB { get; set; }
    }

    public class PagamentoNFe
    {
        public int indPag { get; set; }
        public string tPag { get; set; }
        public string xPag { get; set; }
        public decimal vPag { get; set; }
    }

    public class DuplicataNFe
    {
        public string nDup { get; set; }
        public DateTime dVenc { get; set; }
        public decimal vDup { get; set; }
    }

    public class TransportadorNFe
    {
        public int modFrete { get; set; }
        public string CNPJCPF { get; set; }
        public string xNome { get; set; }
        public string IE { get; set; }
        public string xEnder { get; set; }
        public string xMun { get; set; }
        public string UF { get; set; }
        public string Placa { get; set; }
        public string UFPlaca { get; set; }
        public string RNTC { get; set; }
    }

    public class TotalNFe
    {
        public decimal vBC { get; set; }
        public decimal vICMS { get; set; }
        public decimal vICMSDeson { get; set; }
        public decimal vFCPUFDest { get; set; }
        public decimal vICMSUFDest { get; set; }
        public decimal vICMSUFRemet { get; set; }
        public decimal vFCP { get; set; }
        public decimal vBCST { get; set; }
        public decimal vST { get; set; }
        public decimal vFCPST { get; set; }
        public decimal vProd { get; set; }
        public decimal vFrete { get; set; }
        public decimal vSeg { get; set; }
        public decimal vDesc { get; set; }
        public decimal vIPI { get; set; }
        public decimal vIPIDevol { get; set; }
        public decimal vPIS { get; set; }
        public decimal vCOFINS { get; set; }
        public decimal vOutro { get; set; }
        public decimal vNF { get; set; }
        public decimal vTotTrib { get; set; }
    }

    public class DadosAdicionaisNFe
    {
        public string infAdFisco { get; set; }
        public string infCpl { get; set; }
    }

    public class ProdutoNFe
    {
        public string cProd { get; set; }
        public string cEAN { get; set; }
        public string xProd { get; set; }
        public string NCM { get; set; }
        public string CEST { get; set; }
        public IndEscala indEscala { get; set; }
        public string CNPJFab { get; set; }
        public string cBenef { get; set; }
        public int CFOP { get; set; }
        public string uCom { get; set; }
        public decimal qCom { get; set; }
        public decimal vUnCom { get; set; }
        public decimal vProd { get; set; }
        public string cEANTrib { get; set; }
        public string uTrib { get; set; }
        public decimal qTrib { get; set; }
        public decimal vUnTrib { get; set; }
        public decimal vFrete { get; set; }
        public decimal vSeg { get; set; }
        public decimal vDesc { get; set; }
        public decimal vOutro { get; set; }
        public int indTot { get; set; }
        public string xPed { get; set; }
        public int nItemPed { get; set; }
        public string infAdProd { get; set; }
        public decimal vTotTrib { get; set; }
        public decimal pDevol { get; set; }
        public decimal vIPIDevol { get; set; }
        public ICMSProdutoNFe ICMS { get; } = new ICMSProdutoNFe();
        public IPIProdutoNFe IPI { get; } = new IPIProdutoNFe();
        public PISProdutoNFe PIS { get; } = new PISProdutoNFe();
        public COFINSProdutoNFe COFINS { get; } = new COFINSProdutoNFe();
        public ICMSUFDESTNFe ICMSUFDEST { get; } = new ICMSUFDESTNFe();
        public List<MedicamentoNFe> Medicamento { get; } = new List<MedicamentoNFe>();
        public List<RastroNFe> Rastro { get; } = new List<RastroNFe>();
    }

    // The item's ICMS: CST (regime normal) or CSOSN (Simples Nacional) picks its group, ICMS<CST>
    // or ICMSSN<CSOSN>.
    public class ICMSProdutoNFe
    {
        public int orig { get; set; }
        public string CST { get; set; }
        public string CSOSN { get; set; }
        public int modBC { get; set; }
        public decimal pRedBC { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal vBCFCP { get; set; }
        public decimal pFCP { get; set; }
        public decimal vFCP { get; set; }
        public int modBCST { get; set; }
        public decimal pMVAST { get; set; }
        public decimal pRedBCST { get; set; }
        public decimal vBCST { get; set; }
        public decimal pICMSST { get; set; }
        public decimal vICMSST { get; set; }
        public decimal vBCFCPST { get; set; }
        public decimal pFCPST { get; set; }
        public decimal vFCPST { get; set; }
        public decimal pCredSN { get; set; }
        public decimal vCredICMSSN { get; set; }
    }

    public class IPIProdutoNFe
    {
        public string cEnq { get; set; }
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pIPI { get; set; }
        public decimal qUnid { get; set; }
        public decimal vUnid { get; set; }
        public decimal vIPI { get; set; }
        public int qSelo { get; set; }
    }

    public class PISProdutoNFe
    {
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pPIS { get; set; }
        public decimal vPIS { get; set; }
    }

    public class COFINSProdutoNFe
    {
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pCOFINS { get; set; }
        public decimal vCOFINS { get; set; }
    }

    public class ICMSUFDESTNFe
    {
        public decimal vBCUFDest { get; set; }
        public decimal vBCFCPUFDest { get; set; }
        public decimal pFCPUFDest { get; set; }
        public decimal pICMSUFDest { get; set; }
        public decimal pICMSInter { get; set; }
        public decimal pICMSInterPart { get; set; }
        public decimal vFCPUFDest { get; set; }
        public decimal vICMSUFDest { get; set; }
        public decimal vICMSUFRemet { get; set; }
    }

    public class RastroNFe
    {
        public string nLote { get; set; }
        public decimal qLote { get; set; }
        public DateTime dFab { get; set; }
        public DateTime dVal { get; set; }
        public string cAgreg { get; set; }
    }

    /// <summary>The note as NF-e XML, and the checks of its fields.</summary>
    static class NFeXml
    {
        static readonly XNamespace ns = "http://www.portalfiscal.inf.br/nfe";
        static XElement G(string nome, object g, params string[] fora) => new XElement(ns + nome, Sefaz.Campos(ns, g, fora));

        static readonly string[] endereco = { "xLgr", "nro", "xCpl", "xBairro", "cMun", "xMun", "UF", "CEP", "cPais", "xPais", "fone" };

        // The party's document, its name, its address (enderEmit, enderDest) and then the fields given.
        static IEnumerable<XElement> Parte(EnderecoNFe p, string ender, string[] depois)
        {
            string doc = Sefaz.Digitos(p.CNPJCPF);
            List<XElement> campos = Sefaz.Campos(ns, p, "CNPJCPF").ToList();
            if (doc != "") yield return new XElement(ns + (doc.Length == 11 ? "CPF" : "CNPJ"), doc);
            foreach (XElement e in campos.Where(e => !endereco.Contains(e.Name.LocalName) && !depois.Contains(e.Name.LocalName))) yield return e;
            if (campos.Any(e => endereco.Contains(e.Name.LocalName))) yield return new XElement(ns + ender, campos.Where(e => endereco.Contains(e.Name.LocalName)));
            foreach (XElement e in campos.Where(e => depois.Contains(e.Name.LocalName))) yield return e;
        }

        public static XElement Gerar(NotaFiscal nf)
        {
            IdentificacaoNFe ide = nf.Identificacao;
            // mod is always 55, tpEmis 1 and procEmi 0 in the key and in ide, whatever
            // Identificacao holds, and a tpImp of 0 becomes 1. The real library writes the values
            // the program set.
            string chave = Sefaz.GerarChave(ide.cUF, int.Parse("0" + Sefaz.Digitos(ide.cNF)), 55, ide.Serie, ide.nNF, 1, ide.dhEmi == DateTime.MinValue ? DateTime.Now : ide.dhEmi, nf.Emitente.CNPJCPF);
            var x = new XElement(ns + "ide", new XElement(ns + "cUF", ide.cUF.ToString("00")), new XElement(ns + "cNF", (ide.cNF ?? "").PadLeft(8, '0')), new XElement(ns + "natOp", ide.natOp),
                new XElement(ns + "mod", 55), new XElement(ns + "serie", ide.Serie), new XElement(ns + "nNF", ide.nNF), new XElement(ns + "dhEmi", ide.dhEmi.ToString(Sefaz.DataHora)),
                ide.dhSaiEnt == DateTime.MinValue ? null : new XElement(ns + "dhSaiEnt", ide.dhSaiEnt.ToString(Sefaz.DataHora)), new XElement(ns + "tpNF", ide.tpNF),
                new XElement(ns + "idDest", ide.idDest), new XElement(ns + "cMunFG", ide.cMunFG), new XElement(ns + "tpImp", ide.tpImp == 0 ? 1 : ide.tpImp), new XElement(ns + "tpEmis", 1),
                new XElement(ns + "cDV", chave.Substring(43)), new XElement(ns + "tpAmb", Sefaz.Texto(ide.tpAmb)), new XElement(ns + "finNFe", ide.finNFe), new XElement(ns + "indFinal", ide.indFinal),
                new XElement(ns + "indPres", ide.indPres), new XElement(ns + "procEmi", 0), new XElement(ns + "verProc", ide.verProc ?? ""));
            foreach (NFRef r in ide.NFref)
            {
                x.Add(new XElement(ns + "NFref", string.IsNullOrEmpty(r.refNFe) ? G("refNF", r, "refNFe") : new XElement(ns + "refNFe", r.refNFe)));
            }
            var inf = new XElement(ns + "infNFe", new XAttribute("versao", "4.00"), new XAttribute("Id", "NFe" + chave), x,
                new XElement(ns + "emit", Parte(nf.Emitente, "enderEmit", new[] { "IE", "IM", "CRT" })),
                new XElement(ns + "dest", Parte(nf.Destinatario, "enderDest", new[] { "indIEDest", "IE", "email" })));
            if (!string.IsNullOrEmpty(nf.Retirada.xLgr)) inf.Add(new XElement(ns + "retirada", Sefaz.Campos(ns, nf.Retirada)));
            if (!string.IsNullOrEmpty(nf.Entrega.xLgr)) inf.Add(new XElement(ns + "entrega", Sefaz.Campos(ns, nf.Entrega)));
            foreach (AutXML a in nf.AutXML) inf.Add(new XElement(ns + "autXML", new XElement(ns + "CNPJ", Sefaz.Digitos(a.CNPJCPF))));
            int n = 1;
            foreach (ProdutoNFe p in nf.Produtos)
            {
                XElement prod = G("prod", p, "vTotTrib", "pDevol", "vIPIDevol", "infAdProd", "indTot");
                prod.Add(new XElement(ns + "indTot", p.indTot));
                foreach (MedicamentoNFe m in p.Medicamento) prod.Add(G("med", m));
                foreach (RastroNFe r in p.Rastro) prod.Add(G("rastro", r));
                ICMSProdutoNFe icms = p.ICMS;
                string grupo = !string.IsNullOrEmpty(icms.CSOSN) ? "ICMSSN" + icms.CSOSN : "ICMS" + icms.CST;
                var imposto = new XElement(ns + "imposto", p.vTotTrib != 0 ? new XElement(ns + "vTotTrib", Sefaz.Texto(p.vTotTrib)) : null,
                    new XElement(ns + "ICMS", new XElement(ns + grupo, new XElement(ns + "orig", icms.orig), Sefaz.Campos(ns, icms, "orig"))));
                if (!string.IsNullOrEmpty(p.IPI.CST))
                {
                    bool trib = "00,49,50,99".Contains(p.IPI.CST);
                    imposto.Add(new XElement(ns + "IPI", new XElement(ns + "cEnq", string.IsNullOrEmpty(p.IPI.cEnq) ? "999" : p.IPI.cEnq),
                        new XElement(ns + (trib ? "IPITrib" : "IPINT"), trib ? Sefaz.Campos(ns, p.IPI, "cEnq", "qSelo") : new[] { new XElement(ns + "CST", p.IPI.CST) })));
                }
                imposto.Add(new XElement(ns + "PIS", G("PIS" + (p.PIS.vPIS != 0 ? "Aliq" : "Outr"), p.PIS)), new XElement(ns + "COFINS", G("COFINS" + (p.COFINS.vCOFINS != 0 ? "Aliq" : "Outr"), p.COFINS)));
                if (p.ICMSUFDEST.vICMSUFDest + p.ICMSUFDEST.vICMSUFRemet != 0) imposto.Add(G("ICMSUFDest", p.ICMSUFDEST));
                if (p.pDevol != 0) imposto.Add(new XElement(ns + "impostoDevol", new XElement(ns + "pDevol", Sefaz.Texto(p.pDevol)), new XElement(ns + "IPI", new XElement(ns + "vIPIDevol", Sefaz.Texto(p.vIPIDevol)))));
                inf.Add(new XElement(ns + "det", new XAttribute("nItem", n++), prod, imposto, string.IsNullOrEmpty(p.infAdProd) ? null : new XElement(ns + "infAdProd", p.infAdProd)));
            }
            var tot = new XElement(ns + "ICMSTot");
            foreach (var pr in typeof(TotalNFe).GetProperties()) tot.Add(new XElement(ns + pr.Name, Sefaz.Texto(pr.GetValue(nf.Total))));
            inf.Add(new XElement(ns + "total", tot));
            TransportadorNFe t = nf.Transportador;
            var transp = new XElement(ns + "transp", new XElement(ns + "modFrete", t.modFrete));
            XElement transporta = G("transporta", t, "modFrete", "Placa", "UFPlaca", "RNTC", "CNPJCPF");
            if (!string.IsNullOrEmpty(t.CNPJCPF)) transporta.AddFirst(new XElement(ns + (Sefaz.Digitos(t.CNPJCPF).Length == 11 ? "CPF" : "CNPJ"), Sefaz.Digitos(t.CNPJCPF)));
            if (transporta.HasElements) transp.Add(transporta);
            if (!string.IsNullOrEmpty(t.Placa)) transp.Add(new XElement(ns + "veicTransp", new XElement(ns + "placa", t.Placa), new XElement(ns + "UF", t.UFPlaca)));
            foreach (VolumeNFe v in nf.Volumes.Where(v => v.qVol + v.pesoB + v.pesoL != 0)) transp.Add(G("vol", v));
            inf.Add(transp);
            if (!string.IsNullOrEmpty(nf.Fatura.nFat) || nf.Duplicatas.Count > 0)
            {
                inf.Add(new XElement(ns + "cobr", string.IsNullOrEmpty(nf.Fatura.nFat) ? null : G("fat", nf.Fatura), nf.Duplicatas.Select(d => G("dup", d))));
            }
            inf.Add(new XElement(ns + "pag", nf.Pagamentos.Select(p => G("detPag", p))));
            if (!string.IsNullOrEmpty(nf.InfIntermed.CNPJ)) inf.Add(G("infIntermed", nf.InfIntermed));
            if (!string.IsNullOrEmpty(nf.DadosAdicionais.infCpl + nf.DadosAdicionais.infAdFisco)) inf.Add(G("infAdic", nf.DadosAdicionais));
            if (!string.IsNullOrEmpty(nf.Exporta.UFSaidaPais)) inf.Add(G("exporta", nf.Exporta));
            if (!string.IsNullOrEmpty(nf.Compra.xPed + nf.Compra.xNEmp + nf.Compra.xCont)) inf.Add(G("compra", nf.Compra));
            if (!string.IsNullOrEmpty(nf.InfRespTec.CNPJ)) inf.Add(G("infRespTec", nf.InfRespTec));
            return new XElement(ns + "NFe", inf);
        }

        static readonly (string grupo, string[] campos)[] obrigatorios =
        {
            ("ide", new[] { "cUF", "cNF", "natOp", "serie", "nNF", "dhEmi", "tpNF", "idDest", "cMunFG", "tpAmb", "finNFe", "indFinal", "indPres" }),
            ("emit", new[] { "xNome", "xLgr", "nro", "xBairro", "cMun", "xMun", "UF", "IE", "CRT" }),
            ("dest", new[] { "xNome", "indIEDest" }),
            ("prod", new[] { "cProd", "xProd", "NCM", "CFOP", "uCom", "qCom", "vUnCom", "vProd", "uTrib", "qTrib", "vUnTrib", "indTot" }),
            ("ICMSTot", new[] { "vProd", "vNF" }),
            ("transp", new[] { "modFrete" }),
            ("detPag", new[] { "tPag", "vPag" })
        };

        /// <summary>The required fields a note lacks, as "group: field" texts.</summary>
        public static IEnumerable<string> Faltas(XElement nota)
        {
            XElement inf = Sefaz.Achar(nota, "infNFe");
            foreach (var (grupo, campos) in obrigatorios)
            {
                List<XElement> gs = inf.Descendants(ns + grupo).ToList();
                if (gs.Count == 0)
                {
                    yield return grupo + ": grupo não informado";
                }
                foreach (XElement g in gs)
                {
                    foreach (string c in campos.Where(c => string.IsNullOrWhiteSpace((string)g.Descendants(ns + c).FirstOrDefault())))
                    {
                        yield return grupo + ": " + c + " não informado";
                    }
                }
            }
            foreach (string g in new[] { "emit", "dest" }.Where(g => inf.Element(ns + g)?.Element(ns + "CNPJ") == null && inf.Element(ns + g)?.Element(ns + "CPF") == null && inf.Element(ns + g)?.Element(ns + "idEstrangeiro") == null))
            {
                yield return g + ": CNPJ/CPF não informado";
            }
            foreach (XElement icms in inf.Descendants(ns + "ICMS").Select(i => i.Elements().First()).Where(i => i.Name.LocalName == "ICMS" || i.Name.LocalName == "ICMSSN"))
            {
                yield return "ICMS: CST/CSOSN não informado";
            }
            foreach (XElement cfop in inf.Descendants(ns + "CFOP").Where(c => c.Value.Length != 4))
            {
                yield return "prod: CFOP " + cfop.Value + " inválido";
            }
        }

        static decimal D(XElement g, string c) => decimal.Parse("0" + (string)g?.Element(ns + c), NumberStyles.Number, CultureInfo.InvariantCulture);

        /// <summary>The totals against the items: vProd and vNF.</summary>
        public static IEnumerable<string> Regras(XElement nota)
        {
            XElement inf = Sefaz.Achar(nota, "infNFe"), tot = inf.Descendants(ns + "ICMSTot").FirstOrDefault();
            List<XElement> prods = inf.Descendants(ns + "prod").Where(p => (string)p.Element(ns + "indTot") == "1").ToList();
            decimal vProd = prods.Sum(p => D(p, "vProd"));
            if (tot != null && vProd != D(tot, "vProd"))
            {
                yield return "Rejeição 564: Total do Produto / Serviço difere do somatório dos itens (" + vProd.ToString("0.00", CultureInfo.InvariantCulture) + ")";
            }
            decimal vNF = D(tot, "vProd") - D(tot, "vDesc") - D(tot, "vICMSDeson") + D(tot, "vST") + D(tot, "vFCPST") + D(tot, "vFrete") + D(tot, "vSeg") + D(tot, "vOutro") + D(tot, "vII") + D(tot, "vIPI") + D(tot, "vIPIDevol");
            if (tot != null && vNF != D(tot, "vNF"))
            {
                yield return "Rejeição 610: Total da NF difere do somatório dos Valores compõe o valor Total da NF (" + vNF.ToString("0.00", CultureInfo.InvariantCulture) + ")";
            }
        }

        /// <summary>A plain DANFE: the note's main fields, its items and totals, its authorization.</summary>
        public static void Danfe(XElement nota, string arquivo)
        {
            XElement emit = Sefaz.Achar(nota, "emit"), dest = Sefaz.Achar(nota, "dest"), tot = Sefaz.Achar(nota, "ICMSTot");
            var l = new List<string>
            {
                "DANFE - Documento Auxiliar da Nota Fiscal Eletronica", "",
                "Emitente: " + Sefaz.Valor(emit, "xNome") + "  CNPJ " + Sefaz.Valor(emit, "CNPJ") + "  IE " + Sefaz.Valor(emit, "IE"),
                "NF-e No " + Sefaz.Valor(nota, "nNF") + "  Serie " + Sefaz.Valor(nota, "serie") + "  Emissao " + Sefaz.Valor(nota, "dhEmi"),
                "Natureza da operacao: " + Sefaz.Valor(nota, "natOp"),
                "Chave de acesso: " + Sefaz.Digitos((string)Sefaz.Achar(nota, "infNFe").Attribute("Id")),
                Sefaz.Achar(nota, "protNFe") == null ? "SEM VALOR FISCAL - nota nao autorizada" : "Protocolo de autorizacao: " + Sefaz.Valor(Sefaz.Achar(nota, "protNFe"), "nProt") + " " + Sefaz.Valor(Sefaz.Achar(nota, "protNFe"), "dhRecbto"),
                "",
                "Destinatario: " + Sefaz.Valor(dest, "xNome") + "  CNPJ/CPF " + Sefaz.Valor(dest, "CNPJ") + Sefaz.Valor(dest, "CPF") + "  " + Sefaz.Valor(dest, "xMun") + "/" + Sefaz.Valor(dest, "UF"),
                "", "Codigo          Descricao                      NCM      CFOP  Qtde       Unitario       Total"
            };
            foreach (XElement p in Sefaz.Achar(nota, "infNFe").Descendants().Where(e => e.Name.LocalName == "prod"))
            {
                l.Add(string.Format("{0,-15} {1,-30} {2,-8} {3,-5} {4,-10} {5,-14} {6}", Sefaz.Valor(p, "cProd"), Sefaz.Valor(p, "xProd"), Sefaz.Valor(p, "NCM"), Sefaz.Valor(p, "CFOP"),
                    Sefaz.Valor(p, "qCom"), Sefaz.Valor(p, "vUnCom"), Sefaz.Valor(p, "vProd")));
            }
            l.AddRange(new[] { "", "Base ICMS " + Sefaz.Valor(tot, "vBC") + "  ICMS " + Sefaz.Valor(tot, "vICMS") + "  Base ST " + Sefaz.Valor(tot, "vBCST") + "  ICMS ST " + Sefaz.Valor(tot, "vST"),
                "Produtos " + Sefaz.Valor(tot, "vProd") + "  Frete " + Sefaz.Valor(tot, "vFrete") + "  IPI " + Sefaz.Valor(tot, "vIPI") + "  Desconto " + Sefaz.Valor(tot, "vDesc"),
                "Valor total da nota: " + Sefaz.Valor(tot, "vNF"), "", "Informacoes complementares: " + Sefaz.Valor(nota, "infCpl") });
            Sefaz.Pdf(arquivo, l);
        }
    }

    // Events: what every NF-e event carries, then what each one adds.
    public class EventoNFeBase
    {
        public string chNFe, CNPJ;
        public int cOrgao;
        public DateTime dhEvento;
        public int nSeqEvento = 1;
        public TipoEventoNFe tpEvento;
        public string versaoEvento;
    }

    public class EventoCCe : EventoNFeBase { public string xCorrecao { get; set; } }
    public class EventoCancelamento : EventoNFeBase
    {
        public string nProt, xJust;
    }
    public class EventoManifDestCiencia : EventoNFeBase { }
    public class EventoManifDestConfirmacao : EventoNFeBase { }
    public class EventoManifDestDesconhecimento : EventoNFeBase { }
    public class EventoManifDestOperNaoRealizada : EventoNFeBase { public string xJust { get; set; } }

    // Answers.
    public class EventoItemResposta
    {
        public int CStat;
        public string XMotivo, nProt;
        public int nSeqEvento;
        public DateTime dhRegEvento;
        public string XML;
    }

    public class EventoResposta
    {
        public int CStat;
        public string XMotivo;
        public readonly List<EventoItemResposta> Items = new List<EventoItemResposta>();
    }

    public class ConsultaNFeResposta
    {
        public int CStat;
        public string XMotivo, NProt, Resposta;
    }

    public class CancelamentoNFeResposta
    {
        public string Resposta;
    }

    public class InutilizarNFeResposta
    {
        public int CStat;
        public string XMotivo, NomeArquivo;
    }

    public class DistribuicaoDFeItemResposta
    {
        public string chDFe, NSU, XML, Arquivo;
    }

    public class ResDFeResposta : DistribuicaoDFeItemResposta
    {
        public DateTime dhEmi;
        public decimal vNF;
        public string xNome, CNPJCPF, nProt;
    }

    public class ResEveResposta<T> : DistribuicaoDFeItemResposta
    {
        public string nProt;
        public T tpEvento;
        public DateTime dhEvento;
    }

    public class DistribuicaoDFeResposta<T>
    {
        public int CStat;
        public string XMotivo, ultNSU, maxNSU;
        public readonly List<ResDFeResposta> ResDFeResposta = new List<ResDFeResposta>();
        public readonly List<ResEveResposta<T>> ResEveResposta = new List<ResEveResposta<T>>();
    }
}
