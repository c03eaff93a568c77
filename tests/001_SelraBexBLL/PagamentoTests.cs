/*
 * Tests that drive card payments through PagamentoFactory against the shared Terminal.Proxy,
 * mostly in the same order: build the request with Parametros (and Vitrine when the amount is
 * split between receivers), pay with Paga, and then check the receipt from StatusPagamento, the
 * log from Logs.CriaEstruturaLog and the proxy's answers to confirm and undo. Approval is judged
 * by NumeroControle: above zero means approved, and zero means refused. The callback test also
 * registers handlers through Terminal.Registra, and those handlers read a local flag when they are
 * called.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using SelraBex.BLL.Parametros;
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;
using Xunit;

namespace SelraBex.Tests
{
    public class PagamentoTests
    {
        /// <summary>
        /// This is expression-bodied, so each access reads Terminal.Proxy again, and every test
        /// here works on that one shared proxy.
        /// </summary>
        private static QUASAZOProxy Proxy => Terminal.Proxy;

        /// <summary>
        /// Two receivers split one item worth 100. The callers pass 60 and 40, which add up to the
        /// payment's 100, or 60 and 30, which add up to 90, for the refused case.
        /// </summary>
        private static ParametrosPagamentoVitrine Vitrine(decimal recebedor1, decimal recebedor2) => new ParametrosPagamentoVitrine
        {
            QuantidadeItensVitrine = 1,
            ParametrosPagamentoVitrineItens = new[] { new ParametrosPagamentoVitrineItens { Valor = 100m, Descricao = "VESTIDO", Quantidade = 1, Codigo = 7891234567890 } },
            ParametrosPagamentoVitrineReceber = new[]
            {
                new ParametrosPagamentoVitrineReceber { CNPJ = "11222333000181", Valor = recebedor1 },
                new ParametrosPagamentoVitrineReceber { CNPJ = "99888777000166", Valor = recebedor2 }
            }
        };

        /// <summary>
        /// This always starts a single instalment (sequence 1, dated today, operation "00") called
        /// from LocalChamada.PAGAMENTO, the place the state machine check below expects.
        /// </summary>
        private static ParametrosPagamento Parametros(TipoPagamento tipo, decimal valor) => new ParametrosPagamento
        {
            TipoTransacao = tipo, Valor = valor, TipoOperacao = "00", NumeroParcelas = 1, SequenciaParcela = 1,
            Data = DateTime.Today, LocalChamada = LocalChamada.PAGAMENTO
        };

        private static IPagamento Paga(ParametrosPagamento p, ParametrosPagamentoVitrine vitrine)
        {
            var pagamento = PagamentoFactory.CriarPagamento(p.TipoTransacao, Proxy, vitrine);
            // The bool returned by GeraPagamento is dropped here, so callers read success from
            // NumeroControle.
            pagamento.GeraPagamento(p.Valor, p.NumeroCupom, p.TipoOperacao, p.NumeroParcelas, p.SequenciaParcela, p.Data, p.ValorParcela, p.ValorTaxaServico);
            return pagamento;
        }

        /// <summary>
        /// The payment job as QuasaZoEfetuaPagamento joins it (state machine, factory, GeraPagamento, StatusPagamento
        /// with the receipt, NSU, Logs), then the confirmation as QuasaZo.ConcluiTransacao does it, with a fresh payment.
        /// </summary>
        [Theory]
        [InlineData(TipoPagamento.Debito, false, "CDB", "DEBITO")]
        [InlineData(TipoPagamento.Credito, false, "CCR", "CREDITO")]
        [InlineData(TipoPagamento.Crediario, false, "CCD", "CREDIARIO")]
        [InlineData(TipoPagamento.Voucher, false, "CCV", "VOUCHER")]
        [InlineData(TipoPagamento.Debito, true, "CDB", "RECEBEDOR 99888777000166 R$ 40,00")]
        [InlineData(TipoPagamento.Credito, true, "CCR", "RECEBEDOR 99888777000166 R$ 40,00")]
        public void Pagamento_aprovado_tem_cupom_log_e_e_confirmado(TipoPagamento tipo, bool dividido, string registro, string noCupom)
        {
            var parametros = Parametros(tipo, 100m);
            // Validates that EfetuaPagamento may be called from the PAGAMENTO location that
            // Parametros set.
            Assert.True(new QuasaZoStateMachine().ValidaEstado(parametros.LocalChamada, ChamadaQuasaZo.EfetuaPagamento));

            // The split case uses receivers of 60 and 40, whose sum matches the 100 paid, and its
            // expected receipt line names the second receiver with R$ 40,00.
            var pagamento = Paga(parametros, dividido ? Vitrine(60m, 40m) : new ParametrosPagamentoVitrine());
            var status = new StatusPagamento(pagamento, parametros);
            // The control number is padded to six digits (for example 42 gives "000042") so it
            // matches the receipt's CONTROLE line.
            var nsu = pagamento.NumeroControle.ToString("000000");
            // The log is read before the confirmation further down.
            var movimento = new Logs(Proxy).CriaEstruturaLog();

            Assert.True(pagamento.NumeroControle > 0);
            Assert.Contains(noCupom, status.CupomFiscal);
            Assert.Contains("CONTROLE " + nsu, status.CupomFiscal);
            Assert.Equal(registro, movimento.TipoRegistro);
            // These four values are expected for every type, split or not, so the acquirer CNPJ
            // does not come from the vitrine's first receiver.
            Assert.Equal("555566", movimento.BinCartao);
            Assert.Equal("0002", movimento.CodigoBandeira);
            Assert.Equal("11222333000181", movimento.CNPJRedeAdquirente);
            Assert.Equal("PORTADOR DO CARTAO", movimento.NomePortadorCartao);
            // NsuHost is compared as a number, so padding in the log text does not matter.
            Assert.Equal(pagamento.NumeroControle, int.Parse(movimento.NsuHost));

            // Confirmation goes through a new payment object with an empty vitrine and the
            // unpadded control number, as the program confirms. The undo that follows must then
            // fail with a non-zero result.
            PagamentoFactory.CriarPagamento(tipo, Proxy, new ParametrosPagamentoVitrine()).GeraConclusao(new StringBuilder(pagamento.NumeroControle.ToString()));
            // A confirmed transaction can no longer be undone.
            Assert.NotEqual(0, Proxy.DesfazerCartao(new StringBuilder(nsu)));
        }

        /// <summary>
        /// Every amount reaches the terminal in cents: the total and instalment of a credit and of a crediário.
        /// </summary>
        [Theory]
        [InlineData(TipoPagamento.Credito, "99.90", 3, "33.30", "VALOR R$ 99,90", "PARCELAS 03 DE R$ 33,30")]
        [InlineData(TipoPagamento.Crediario, "80.00", 4, "20.00", "VALOR R$ 80,00", "PARCELAS 04 DE R$ 20,00")]
        public void Parcelas_com_centavos_chegam_ao_terminal(TipoPagamento tipo, string valor, int parcelas, string valorParcela, string total, string noCupom)
        {
            // InlineData cannot carry decimal constants, so the amounts come in as text. The
            // invariant culture reads "99.90" with a dot whatever the machine's culture, while the
            // receipt shows it as 99,90.
            var parametros = Parametros(tipo, decimal.Parse(valor, CultureInfo.InvariantCulture));
            parametros.NumeroParcelas = parcelas;
            // The instalment is passed explicitly: 99.90 / 3 = 33.30 and 80.00 / 4 = 20.00.
            parametros.ValorParcela = decimal.Parse(valorParcela, CultureInfo.InvariantCulture);

            var cupom = new StatusPagamento(Paga(parametros, new ParametrosPagamentoVitrine()), parametros).CupomFiscal;

            Assert.Contains(total, cupom);
            Assert.Contains(noCupom, cupom);
        }

        [Theory]
        [InlineData(TipoPagamento.Desconhecido, false)]
        [InlineData(TipoPagamento.Credito, true)]
        public void Pagamento_recusado_nao_tem_cupom_nem_controle(TipoPagamento tipo, bool divisaoErrada)
        {
            // The refusals are an unknown payment type, or receivers adding up to 90 against 100
            // paid.
            var pagamento = Paga(Parametros(tipo, 100m), divisaoErrada ? Vitrine(60m, 30m) : new ParametrosPagamentoVitrine());

            Assert.Equal(0, pagamento.NumeroControle);
            // A refused payment must give an empty receipt, not null.
            Assert.Equal("", pagamento.GeraCupom());
        }

        /// <summary>
        /// QuasaZo.DesfazerCartao: a payment that was not confirmed is undone by its NSU and can no longer be confirmed.
        /// </summary>
        [Fact]
        public void Pagamento_nao_confirmado_e_desfeito()
        {
            var pagamento = Paga(Parametros(TipoPagamento.Credito, 50m), new ParametrosPagamentoVitrine());
            var nsu = pagamento.NumeroControle.ToString("000000");

            // A result of 0 means the undo succeeded. Once the payment is undone, confirming the
            // same NSU has to return non-zero.
            Assert.Equal(0, Proxy.DesfazerCartao(new StringBuilder(nsu)));
            Assert.NotEqual(0, Proxy.ConfirmarCartaoCredito(new StringBuilder(nsu)));
        }

        /// <summary>
        /// The terminal calls back into the program's callback classes: messages reach QuasaZoRegPDVMensagem, and an
        /// operator's Cancel read through QuasaZoRegPDVOperacaoCancelada stops the payment.
        /// </summary>
        [Fact]
        public void Transacao_chama_o_programa_de_volta()
        {
            var mensagens = new List<string>();
            var cancelar = false;
            // Every message the terminal sends during a payment is collected, so the approval text
            // can be looked for afterwards.
            Terminal.Registra("QuasaZoRegPDVMensagem", o => mensagens.Add((string)Terminal.Campo(o, "Message")));
            // The lambda reads cancelar when it is called, not when it is registered. While the
            // flag is false it passes -1, and once the flag is true it passes 0, which the second
            // payment expects to stop the transaction.
            Terminal.Registra("QuasaZoRegPDVOperacaoCancelada", o => Terminal.Chama(o, "SetaRetornoOperacaoCancelada", cancelar ? 0 : -1));

            // The vitrine is null here, unlike the other tests, which pass an empty one.
            Assert.True(Paga(Parametros(TipoPagamento.Debito, 20m), null).NumeroControle > 0);
            Assert.Contains("TRANSACAO APROVADA", mensagens);

            cancelar = true;
            try
            {
                Assert.Equal(0, Paga(Parametros(TipoPagamento.Debito, 20m), null).NumeroControle);
            }
            finally
            {
                // This resets in finally, so the registered handler answers -1 again on any later
                // call even if the assertion above fails.
                cancelar = false;
            }
        }
    }
}
