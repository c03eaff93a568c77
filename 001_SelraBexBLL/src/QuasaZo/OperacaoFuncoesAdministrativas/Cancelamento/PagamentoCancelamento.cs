/*
 * Runs a card cancellation in a single call to GeraPagamento. It starts the cancellation, and on
 * success loads the receipt named by the returned control number and confirms it. It then
 * finalizes and captures the last transaction log on both outcomes. GeraConclusao and
 * GeraFinalizacao are empty because GeraPagamento already confirms and finalizes. The amount,
 * coupon and other arguments are never sent to the terminal.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;

namespace SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.Cancelamento
{
    public class PagamentoCancelamento : IPagamento
    {
        /// <summary>
        /// Each instance creates its own proxy instead of receiving one through the constructor, as
        /// the other payment classes here do.
        /// </summary>
        QUASAZOProxy _quasaZoProxy = new QUASAZOProxy();
        StringBuilder _numeroControle = new StringBuilder();
        string DadosCupom;
        string DadosLogTransacao;
        /// <summary>
        /// Zero while the control number is empty. A non-numeric value makes Convert.ToInt32 throw.
        /// </summary>
        public int NumeroControle
        {
            get
            {
                if (string.IsNullOrEmpty(_numeroControle.ToString()))
                    return 0;

                return Convert.ToInt32(_numeroControle.ToString());
            }
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoCancelamento)}.{nameof(GeraPagamento)}()",
                $" - "
            );
            // The out parameter replaces the initial empty builder with the one the proxy returns.
            int retornoQuasaZo = _quasaZoProxy.TransacaoCancelamento(out _numeroControle);
            if (retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoCancelamento)}.{nameof(GeraPagamento)}()",
                    $" - "
                );
                // Read before confirmation, so a missing receipt file throws before the
                // cancellation is confirmed or finalized.
                DadosCupom = CarregarCupom(_numeroControle);

                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoCancelamento)}.{nameof(GeraPagamento)}()",
                    $" - "
                );
                // Confirms through the credit call whatever card was cancelled, using the same
                // control number as the receipt.
                _quasaZoProxy.ConfirmarCartaoCredito(_numeroControle);
            }

            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoCancelamento)}.{nameof(GeraPagamento)}()",
                $" - "
            );
            // Runs whether the cancellation succeeded or not.
            _quasaZoProxy.FinalizarTransacao();
            DadosLogTransacao = _quasaZoProxy.LogUltimaTransacao("");

            return retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            return DadosCupom;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
        }

        public void GeraFinalizacao()
        {
        }

        /// <summary>
        /// An empty control number yields an empty receipt. A value of "0" would reach Cupom as
        /// zero and read ULTIMO.PRN instead.
        /// </summary>
        private string CarregarCupom(StringBuilder numeroControle)
        {
            if (!string.IsNullOrEmpty(numeroControle.ToString()))
            {
                Cupom cupom = new Cupom(Convert.ToInt32(numeroControle.ToString()));
                return cupom.ComprovantePagamento;
            }
            return string.Empty;
        }
    }
}
