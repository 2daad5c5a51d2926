// Stand-in for the ACBrLib.ETQ wrapper (label printers), which no registry serves: the members the
// program calls. It is a device, so its commands do nothing.
using ACBrLib.Core;
using ACBrLib.Core.ETQ;

namespace ACBrLib.ETQ
{
    public class ACBrETQ : ACBrLibHandle
    {
        public ACBrETQ(string eArqConfig = "", string eChaveCrypt = "") { }
        public ETQConfig Config { get; } = new ETQConfig();
        public void Ativar() { }
        public void Desativar() { }
        public void IniciarEtiqueta() { }
        public void FinalizarEtiqueta(int aCopias, int aAvancoEtq) { }
        public void Imprimir(int aCopias, int aAvancoEtq) { }
        public void ImprimirTexto(int orientacao, string fonte, int multiplicadorH, int multiplicadorV, int vertical,
            int horizontal, string texto, int subFonte, bool imprimirReverso) { }
        public void ImprimirCaixa(int vertical, int horizontal, int largura, int altura, int espessuraVertical, int espessuraHorizontal) { }
        public void ImprimirLinha(int vertical, int horizontal, int largura, int altura) { }
        public void ImprimirBarras(int orientacao, int tipoBarras, int larguraBarraLarga, int larguraBarraFina, int vertical,
            int horizontal, string texto, int alturaCodBarras, int exibeCodigo) { }
        public void ImprimirImagem(int multiplicadorImagem, int vertical, int horizontal, string nomeImagem) { }
    }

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
