// Stand-in for the ACBrLib.NFe wrapper (NF-e), which no registry serves: the types and members the
// program calls. See Core.cs for what the stand-in does and does not do.
using System;
using System.Collections.Generic;
using ACBrLib.Core;
using ACBrLib.Core.Config;
using ACBrLib.Core.DFe;
using ACBrLib.Core.NFe;

namespace ACBrLib.NFe
{
    public enum TipoEventoNFe { teCCe = 110110, teCancelamento = 110111 }
    public enum IndEscala { ieNaoRelevante }
    public enum ProcessoEmissao { peAplicativoContribuinte }
    public enum IndicadorIE { inContribuinte = 1, inIsento = 2, inNaoContribuinte = 9 }

    public class ACBrNFe : ACBrLibHandle
    {
        public ACBrNFe(string eArqConfig = "", string eChaveCrypt = "") { }
        public NFeConfig Config { get; } = new NFeConfig();
        public void LimparLista() { }
        public void LimparListaEventos() { }
        public void CarregarXML(string eArquivoOuXml) { }
        public void CarregarNFe(NotaFiscal nfe) { }
        public void CarregarEvento(EventoNFeBase evento) { }
        public void GravarXml(int aIndex, string eNomeArquivo = "", string ePathArquivo = "") { }
        public void Assinar() { }
        public void Validar() { }
        public void Imprimir(string cImpressora = "", int nNumCopias = 1, string cProtocolo = "", bool? Preview = null,
            bool? cMarcaDagua = null, bool? bViaConsumidor = null, bool? bSimplificado = null) { }
        public void ImprimirEvento(string eArquivoXmlNFe, string eArquivoXmlEvento) { }
        public void EnviarEmail(string ePara, string eChaveNFe, bool aEnviaPDF, string eAssunto, string eMensagem,
            string[] eCc = null, string[] eAnexos = null) { }
        public string ValidarRegrasdeNegocios() { throw NaoDisponivel("ValidarRegrasdeNegocios"); }
        public string ObterXml(int aIndex) { throw NaoDisponivel("ObterXml"); }
        public string GerarChave(int aCodigoUf, int aCodigoNumerico, int aModelo, int aSerie, int aNumero, int aTpEmi,
            DateTime aEmissao, string acpfcnpj) { throw NaoDisponivel("GerarChave"); }
        public StatusServicoResposta StatusServico() { throw NaoDisponivel("StatusServico"); }
        public EnvioRetornoResposta Enviar(int aLote, bool imprimir = false, bool sincrono = false, bool zipado = false) { throw NaoDisponivel("Enviar"); }
        public ConsultaNFeResposta Consultar(string eChaveOuNFe, bool extrairEventos = false) { throw NaoDisponivel("Consultar"); }
        public CancelamentoNFeResposta Cancelar(string eChave, string eJustificativa, string eCNPJ, int aLote) { throw NaoDisponivel("Cancelar"); }
        public InutilizarNFeResposta Inutilizar(string acnpj, string aJustificativa, int ano, int modelo, int serie, int numeroInicial, int numeroFinal) { throw NaoDisponivel("Inutilizar"); }
        public EventoResposta EnviarEvento(int aLote) { throw NaoDisponivel("EnviarEvento"); }
        public DistribuicaoDFeResposta<TipoEventoNFe> DistribuicaoDFe(int acUFAutor, string eCnpjcpf, string eultNsu, string eArquivoOuXml) { throw NaoDisponivel("DistribuicaoDFe"); }
        public DistribuicaoDFeResposta<TipoEventoNFe> DistribuicaoDFePorChave(int acUFAutor, string eCnpjcpf, string echNFe) { throw NaoDisponivel("DistribuicaoDFePorChave"); }
    }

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

    // The note and its groups. Most groups are filled by the program through reflection from its
    // dictionaries, so they carry only the members the code names.
    public class NotaFiscal
    {
        public readonly IdentificacaoNFe Identificacao = new IdentificacaoNFe();
        public readonly GrupoNFe Emitente = new GrupoNFe();
        public readonly DestinatarioNFe Destinatario = new DestinatarioNFe();
        public readonly GrupoNFe InfIntermed = new GrupoNFe();
        public readonly GrupoNFe Exporta = new GrupoNFe();
        public readonly GrupoNFe Entrega = new GrupoNFe();
        public readonly GrupoNFe Retirada = new GrupoNFe();
        public readonly GrupoNFe Compra = new GrupoNFe();
        public readonly GrupoNFe Fatura = new GrupoNFe();
        public readonly GrupoNFe InfRespTec = new GrupoNFe();
        public readonly TransportadorNFe Transportador = new TransportadorNFe();
        public readonly TotalNFe Total = new TotalNFe();
        public readonly DadosAdicionaisNFe DadosAdicionais = new DadosAdicionaisNFe();
        public readonly List<ProdutoNFe> Produtos = new List<ProdutoNFe>();
        public readonly List<VolumeNFe> Volumes = new List<VolumeNFe>();
        public readonly List<PagamentoNFe> Pagamentos = new List<PagamentoNFe>();
        public readonly List<DuplicataNFe> Duplicatas = new List<DuplicataNFe>();
        public readonly List<AutXML> AutXML = new List<AutXML>();
    }

    public class GrupoNFe { }
    public class VolumeNFe { }
    public class PagamentoNFe { }
    public class NFRef { }
    public class AutXML { }
    public class MedicamentoNFe { }

    public class IdentificacaoNFe
    {
        public string cNF { get; set; }
        public ModeloNFe mod { get; set; }
        public int Serie { get; set; }
        public int nNF { get; set; }
        public DateTime dhEmi { get; set; }
        public DateTime dhSaiEnt { get; set; }
        public int tpNF { get; set; }
        public TipoAmbiente tpAmb { get; set; }
        public TipoEmissao tpEmis { get; set; }
        public ProcessoEmissao procEmi { get; set; }
        public string verProc { get; set; }
        public List<NFRef> NFref { get; } = new List<NFRef>();
    }

    public class DestinatarioNFe
    {
        public IndicadorIE indIEDest { get; set; }
        public string xNome { get; set; }
    }

    public class TransportadorNFe
    {
        public string Placa { get; set; }
        public string UFPlaca { get; set; }
    }

    public class TotalNFe
    {
        public decimal vIPI { get; set; }
        public decimal vIPIDevol { get; set; }
        public decimal vTotTrib { get; set; }
    }

    public class DadosAdicionaisNFe
    {
        public string infCpl { get; set; }
    }

    public class DuplicataNFe
    {
        public string nDup { get; set; }
    }

    public class ProdutoNFe
    {
        public string cProd { get; set; }
        public string NCM { get; set; }
        public string cBenef { get; set; }
        public string CNPJFab { get; set; }
        public IndEscala indEscala { get; set; }
        public decimal vTotTrib { get; set; }
        public decimal pDevol { get; set; }
        public decimal vIPIDevol { get; set; }
        public ICMSProdutoNFe ICMS { get; } = new ICMSProdutoNFe();
        public IPIProdutoNFe IPI { get; } = new IPIProdutoNFe();
        public GrupoNFe PIS { get; } = new GrupoNFe();
        public GrupoNFe COFINS { get; } = new GrupoNFe();
        public ICMSUFDESTNFe ICMSUFDEST { get; } = new ICMSUFDESTNFe();
        public List<MedicamentoNFe> Medicamento { get; } = new List<MedicamentoNFe>();
        public List<RastroNFe> Rastro { get; } = new List<RastroNFe>();
    }

    public class ICMSProdutoNFe
    {
        public decimal vBCFCP { get; set; }
        public decimal pFCP { get; set; }
        public decimal vFCP { get; set; }
        public decimal vBCFCPST { get; set; }
        public decimal pFCPST { get; set; }
        public decimal vFCPST { get; set; }
    }

    public class IPIProdutoNFe
    {
        public decimal vIPI { get; set; }
        public decimal pIPI { get; set; }
        public decimal vUnid { get; set; }
        public int qSelo { get; set; }
    }

    public class ICMSUFDESTNFe
    {
        public decimal pICMSInterPart { get; set; }
    }

    public class RastroNFe
    {
        public string nLote { get; set; }
        public decimal qLote { get; set; }
        public DateTime dFab { get; set; }
        public DateTime dVal { get; set; }
        public string cAgreg { get; set; }
    }

    // Events: what every NF-e event carries, then what each one adds.
    public class EventoNFeBase
    {
        public string chNFe, CNPJ;
        public int cOrgao;
        public DateTime dhEvento;
        public int nSeqEvento;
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
