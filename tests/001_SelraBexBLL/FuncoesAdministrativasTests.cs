using System;
using System.IO;
using System.Text;
using SelraBex.BLL.Parametros;
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas;
using Xunit;

namespace SelraBex.Tests
{
    public class FuncoesAdministrativasTests
    {
        private static QUASAZOProxy Proxy => Terminal.Proxy;

        private static int CreditoConfirmado(decimal valor)
        {
            var pagamento = PagamentoFactory.CriarPagamento(TipoPagamento.Credito, Proxy, new ParametrosPagamentoVitrine());
            Assert.True(pagamento.GeraPagamento(valor, 0, "00", 1, 1, DateTime.Today, 0, 0));
            pagamento.GeraConclusao(new StringBuilder(pagamento.NumeroControle.ToString()));
            return pagamento.NumeroControle;
        }

        /// <summary>
        /// QuasaZo.CancelarTransacao: the last confirmed transaction is cancelled, with its receipt and CNC log.
        /// </summary>
        [Fact]
        public void Cancelamento_da_ultima_transacao_confirmada()
        {
            var nsu = CreditoConfirmado(75.50m);
            var funcoes = new FuncoesAdministrativas(Proxy);

            var cancelamento = funcoes.CancelaPagamentoTransacao(0, 0);

            Assert.NotNull(cancelamento);
            Assert.Contains("TRANSACAO CANCELADA " + nsu.ToString("000000"), funcoes.DadosCupom);
            Assert.Contains("CONTROLE " + cancelamento.NumeroControle.ToString("000000"), cancelamento.GeraCupom());
            var movimento = new Logs(Proxy).CriaEstruturaLog();
            Assert.Equal("CNC", movimento.TipoRegistro);
            Assert.Equal(75.50m, movimento.ValorParcela);
            // A card expiring in March keeps its leading zero.
            var registro = Proxy.LogUltimaTransacao("").Remove(98, 4).Insert(98, "0328");
            Assert.Equal("0328", new Cancelamento(registro, Proxy.LogUltimaTransacao("LOGESTENDIDO")).LayoutLog.VencimentoCartao);
        }

        [Fact]
        public void Resumo_de_vendas_soma_as_transacoes_confirmadas()
        {
            var funcoes = new FuncoesAdministrativas(Proxy);
            CreditoConfirmado(10m);

            funcoes.ResumoVendas();

            Assert.Contains("RESUMO DE VENDAS", funcoes.DadosCupom);
            Assert.Matches(@"CREDITO\s+[1-9]\d*\s+R\$", funcoes.DadosCupom);
        }

        /// <summary>
        /// QuasaZo.ImprimirUltimoComprovante: the terminal reprints the last receipt into ULTIMO.PRN.
        /// </summary>
        [Fact]
        public void Reimpressao_do_ultimo_comprovante()
        {
            var nsu = CreditoConfirmado(12m);
            var funcoes = new FuncoesAdministrativas(Proxy);

            funcoes.ReimprimirUltimoCupom();

            Assert.Contains("REIMPRESSAO", funcoes.DadosCupom);
            Assert.Contains("CONTROLE " + nsu.ToString("000000"), funcoes.DadosCupom);
        }

        /// <summary>
        /// FuncoesAdministrativas.RealizaCompraSaque: purchase and cash back reach the terminal in cents (the receipt
        /// shows their sum and the cash back).
        /// </summary>
        [Fact]
        public void Compra_com_saque_chega_ao_terminal_em_centavos()
        {
            var funcoes = new FuncoesAdministrativas(Proxy);

            funcoes.RealizaCompraSaque(45.60m, 0, 20.00m);
            funcoes.ReimprimirUltimoCupom();

            Assert.Contains("VALOR R$ 65,60", funcoes.DadosCupom);
            Assert.Contains("SAQUE R$ 20,00", funcoes.DadosCupom);
        }

        /// <summary>
        /// Logs.CriaEstruturaLog for the records that are not card payments: each is parsed by its layout, which
        /// hands back the terminal number (the empty record has none).
        /// </summary>
        [Theory]
        [InlineData("REI")]
        [InlineData("FIM")]
        [InlineData("INI")]
        [InlineData("VPO")]
        public void Registros_administrativos_no_log(string registro)
        {
            if (registro == "REI")
                Proxy.Inicializar();
            if (registro == "FIM" || registro == "INI")
                Proxy.FinalizarDPOS();
            if (registro == "INI")
                Proxy.Inicializar();
            if (registro == "VPO")
                new FuncoesAdministrativas(Proxy).ResgatarPremioCielo();

            var log = Proxy.LogUltimaTransacao("");
            var movimento = new Logs(Proxy).CriaEstruturaLog();
            if (registro == "FIM")
                Proxy.Inicializar();

            Assert.Equal(registro, log.Substring(10, 3));
            Assert.Equal("1", movimento.NumeroPdv);
        }

        /// <summary>
        /// QuasaZo.ExibirImagemPinPad / ApagarImagemQuasaZo: the PIN pad shows the QR image file and clears it.
        /// </summary>
        [Fact]
        public void Imagem_no_pinpad()
        {
            var arquivo = Path.GetTempFileName();
            File.WriteAllBytes(arquivo, new byte[] { 0x89, 0x50, 0x4E, 0x47 });

            Assert.Equal(0, Proxy.ExibirImagemPinPad(17, "TOKEN-PAYHUB", arquivo));
            Assert.Equal(0, Proxy.ApagarImagemPinPad());
            File.Delete(arquivo);
        }
    }
}
