// Stand-in for the ACBrLib .NET wrappers (ACBrLib.Core and its DFe, NFe, Mail, Config, Boleto and
// ETQ parts), which no registry serves. Only the types and members the program calls are here, in
// the shapes its calls use. The NF-e and MDF-e documents are built, checked, printed and mailed by
// the stand-ins (NFe.cs, MDFe.cs) and the authority answers from the records of Sefaz.cs; calls
// that must bring back an answer from the bank throw NotSupportedException. ACBrIniFile.Parse reads
// INI text for real.
using System;
using System.Collections.Generic;
using System.Text;
using ACBrLib.Core.Mail;

namespace ACBrLib.Core
{
    public enum TipoResposta { INI }

    public abstract class ACBrLibHandle : IDisposable
    {
        /// <summary>
        /// Close and Dispose do nothing in this stub, whereas the real wrappers release their
        /// native ACBrLib library when disposed.
        /// </summary>
        public void Close() { }
        public void Dispose() { }
        protected NotSupportedException NaoDisponivel(string metodo)
        {
            return new NotSupportedException(GetType().Name + "." + metodo + " is not available: this build has no ACBrLib engine.");
        }
    }

    public class ACBrIniSection : Dictionary<string, string>
    {
        public ACBrIniSection(string name) : base(StringComparer.OrdinalIgnoreCase) { Name = name; }
        public string Name { get; }
    }

    public class ACBrIniFile : List<ACBrIniSection>
    {
        public static ACBrIniFile Parse(string content, Encoding encoding = null)
        {
            var ini = new ACBrIniFile();
            foreach (var raw in (content ?? "").Split('\n'))
            {
                var line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.StartsWith("[") && line.EndsWith("]")) ini.Add(new ACBrIniSection(line.Substring(1, line.Length - 2)));
                else if (eq > 0 && ini.Count > 0) ini[ini.Count - 1][line.Substring(0, eq).Trim()] = line.Substring(eq + 1);
            }
            return ini;
        }
    }
}

namespace ACBrLib.Core.DFe
{
    public enum TipoAmbiente { [EnumValue("1")] taProducao, [EnumValue("2")] taHomologacao }
    public enum TipoEmissao { teNormal }

    public class StatusServicoResposta
    {
        public int CStat;
        public string XMotivo, XObs;
    }

    public class RetornoItemResposta
    {
        public int cStat;
        public string xMotivo, nProt, chDFe;
    }

    public class EnvioResposta
    {
        public int CStat;
        public string XMotivo, NRec;
        public RetornoItemResposta ItemResposta;
    }

    public class RetornoResposta
    {
        public int CStat;
        public string XMotivo;
        public readonly List<RetornoItemResposta> Items = new List<RetornoItemResposta>();
    }

    public class EnvioRetornoResposta
    {
        public EnvioResposta Envio;
        public RetornoResposta Retorno;
    }
}

namespace ACBrLib.Core.NFe
{
    public enum ModeloNFe { moNFe }
    public enum VersaoNFe { ve400 }
    public enum TipoDANFE { tiRetrato }
    public enum ImprimeValor { iuComercialETributavel }
}

namespace ACBrLib.Core.Mail
{
    public enum MessPriority { Normal, MP_high }
    public enum MimeChar { UTF8, UTF_8 }
}

namespace ACBrLib.Core.Boleto
{
    public enum ACBrPessoa { pNenhum }
}

namespace ACBrLib.Core.ETQ
{
    public enum ETQPageCode { }
    public enum ETQUnidade { }
}

namespace ACBrLib.Core.Config
{
    public class EmailConfig<T>
    {
        public string Nome, Conta, Usuario, Senha, Servidor, Porta;
        public bool SSL, TLS, Confirmacao, IsHTML;
        public MessPriority Priority;
        public MimeChar Codificacao;
    }

    public class EmissorConfig<T>
    {
        public string CNPJ { get; set; }
        public string NomeFantasia { get; set; }
        public string RazaoSocial { get; set; }
        public string Responsavel { get; set; }
        public string Telefone { get; set; }
        public string Email { get; set; }
    }

    public class PrincipalConfig
    {
        public TipoResposta TipoResposta;
        public int LogNivel;
        public string LogPath;
    }

    // The certificate part (Config.DFe).
    public class CertificadoConfig
    {
        public int SSLCryptLib, SSLHttpLib, SSLXmlSignLib;
        public bool VerificarValidade;
        public string DadosPFX, NumeroSerie, Senha;
    }

    // What the NF-e and MDF-e configurations share.
    public class DFeConfig<T>
    {
        /// <summary>
        /// Plain fields and readonly objects keep each setting only in this instance, and nothing
        /// goes to a configuration file. In the real wrappers, configuration members read and write
        /// the library's INI settings.
        /// </summary>
        public readonly PrincipalConfig Principal = new PrincipalConfig();
        public readonly CertificadoConfig DFe = new CertificadoConfig();
        public readonly EmailConfig<T> Email = new EmailConfig<T>();
        public readonly EmissorConfig<T> SoftwareHouse = new EmissorConfig<T>();
        public readonly EmissorConfig<T> Emissor = new EmissorConfig<T>();
        public DFe.TipoAmbiente Ambiente;
        public DFe.TipoEmissao FormaEmissao;
        public bool ExibirErroSchema, RetirarAcentos, RetirarEspacos, IdentarXML, Visualizar, SalvarWS, SalvarGer, SalvarArq;
        public int SSLType, Timeout, TimeoutPorThread, AguardarConsultaRet, IntervaloTentativas, Tentativas;
        public string IniServicos, PathSchemas, PathSalvar, PathEvento;
        public bool SepararPorCNPJ, SepararPorModelo, SepararPorAno, SepararPorMes, SepararPorDia;
    }
}
