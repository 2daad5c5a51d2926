// Stand-in for the ACBrLib.Boleto wrapper (bank slips and CNAB files), which no registry serves:
// the types and members the program calls. See Core.cs for what the stand-in does and does not do.
using System;
using System.Collections.Generic;
using ACBrLib.Core;
using ACBrLib.Core.Boleto;
using ACBrLib.Core.Config;

namespace ACBrLib.Boleto
{
    public enum CodigoJuros { cjValorDia }
    public enum CodigoNegativacao { cnNenhum }

    public class ACBrBoleto : ACBrLibHandle
    {
        public ACBrBoleto(string eArqConfig = "", string eChaveCrypt = "") { }
        public BoletoConfig Config { get; } = new BoletoConfig();
        public void LimparLista() { }
        public void IncluirTitulos(Titulo[] titulos) { }
        public void SetDiretorioArquivo(string eDir, string eArq) { }
        public void Imprimir(string eNomeImpressora = "") { }
        public void EnviarEmail(string ePara, string eAssunto, string eMensagem, string eCc) { }
        public void GerarRemessa(string eDir, int eNumArquivo, string eNomeArq) { throw NaoDisponivel("GerarRemessa"); }
        public string RetornaLinhaDigitavel(int indice) { throw NaoDisponivel("RetornaLinhaDigitavel"); }
        public RetornoBoleto ObterRetorno(string eDir, string eNomeArq) { throw NaoDisponivel("ObterRetorno"); }
    }

    public class BancoBoleto { public string Numero { get; set; } }
    public class ContaBoleto { public string Numero { get; set; } }
    public class CedenteBoleto
    {
        public string CNPJCPF { get; set; }
        public string CodigoCedente { get; set; }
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
        public AvalistaBoleto Avalista { get; } = new AvalistaBoleto();
    }

    public class Titulo
    {
        public SacadoBoleto Sacado { get; } = new SacadoBoleto();
        public string NumeroDocumento { get; set; }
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
