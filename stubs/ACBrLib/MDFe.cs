// Stand-in for the ACBrLib.MDFe wrapper (MDF-e), which no registry serves: the types and members
// the program calls. See Core.cs for what the stand-in does and does not do.
using System;
using System.Collections.Generic;
using ACBrLib.Core;
using ACBrLib.Core.Config;
using ACBrLib.Core.DFe;

namespace ACBrLib.MDFe
{
    public class ACBrMDFe : ACBrLibHandle
    {
        public ACBrMDFe(string eArqConfig = "", string eChaveCrypt = "") { }
        public MDFeConfig Config { get; } = new MDFeConfig();
        public void LimparLista() { }
        public void LimparListaEventos() { }
        public void CarregarXML(string eArquivoOuXml) { }
        public void CarregarManifesto(Manifesto manifesto) { }
        public void CarregarEvento(EventoMDFeBase evento) { }
        public void CarregarEventoINI(string eArquivoOuIni) { }
        public void Assinar() { }
        public void Validar() { }
        public void Imprimir(string cImpressora = "", int nNumCopias = 1, string cProtocolo = "", bool? bMostrarPreview = null) { }
        public string ValidarRegrasdeNegocios() { throw NaoDisponivel("ValidarRegrasdeNegocios"); }
        public string ObterXml(int aIndex) { throw NaoDisponivel("ObterXml"); }
        public StatusServicoResposta StatusServico() { throw NaoDisponivel("StatusServico"); }
        public EnvioRetornoResposta Enviar(int aLote, bool imprimir = false, bool sincrono = false) { throw NaoDisponivel("Enviar"); }
        public ConsultaMDFeResposta Consultar(string eChaveOuMDFe, bool extrairEventos = false) { throw NaoDisponivel("Consultar"); }
        public CancelamentoMDFeResposta Cancelar(string eChave, string eJustificativa, string eCNPJCPF, int aLote) { throw NaoDisponivel("Cancelar"); }
        public EventoResposta EnviarEvento(int aLote) { throw NaoDisponivel("EnviarEvento"); }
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
        public DateTime dhEmi;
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

    // Events: what every MDF-e event carries, then what each one adds.
    public class EventoMDFeBase
    {
        public string chMDFe, CNPJ;
        public int cOrgao;
        public DateTime dhEvento;
        public int nSeqEvento;
    }

    public class EventoEncerramento : EventoMDFeBase
    {
        public string nProt;
        public DateTime dtEnc;
        public int cUF, cMun;
    }

    public class EventoIncCondutor : EventoMDFeBase
    {
        public string xNome, CPF;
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
}
