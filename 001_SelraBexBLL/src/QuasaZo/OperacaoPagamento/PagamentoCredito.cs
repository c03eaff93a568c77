/*
 * Runs a credit card payment through the shared proxy. It uses the split call when the showcase
 * parameters exist and are marked split, and the plain call otherwise. Both calls take the same
 * arguments apart from the extra parameters object. Both set the return code and control number
 * that GeraCupom and GeraConclusao check, so those two act only after a successful GeraPagamento.
 * GeraFinalizacao finalizes whatever the outcome.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;
using SelraBex.BLL.Extension;
using SelraBex.BLL.Parametros;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    public class PagamentoCredito : IPagamento
    {
        private QUASAZOProxy _quasaZoProxy;
        private int _retornoQuasaZo;
        private StringBuilder _numeroControle = new StringBuilder();
        /// <summary>
        /// May be null; null selects the non-split call.
        /// </summary>
        private ParametrosPagamentoVitrine _parametrosPagamentoVitrine;
        public int NumeroControle
        {
            get
            {
                if (string.IsNullOrEmpty(_numeroControle.ToString()))
                    return 0;

                return Convert.ToInt32(_numeroControle.ToString());
            }
        }

        public PagamentoCredito(QUASAZOProxy quasaZoProxy, ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            _quasaZoProxy = quasaZoProxy;
            _parametrosPagamentoVitrine = parametrosPagamentoVitrine;
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas,
            int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            // Parameters with EhSplitPagamento true go to TransacaoCreditoCompletaSplit. Null
            // parameters, or EhSplitPagamento false, go to TransacaoCreditoCompleta.
            if (_parametrosPagamentoVitrine != null && _parametrosPagamentoVitrine.EhSplitPagamento)
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoCredito)}.{nameof(GeraPagamento)}()-Split",
                    $" -- "
                );
                // Neither path sends the date or the installment sequence. The last text argument
                // is right-aligned to 158 characters, with spaces added on the left only when the
                // literal is shorter than that.
                _retornoQuasaZo = _quasaZoProxy.TransacaoCreditoCompletaSplit
                (
                    valor,
                    numeroCupom,
                    tipoOperacao,
                    numeroParcelas,
                    valorParcela,
                    valorTaxaServico,
                    "N",
                    $"{"00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000",158}",
                    out _numeroControle,
                    _parametrosPagamentoVitrine
                );
            }
            else
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoCredito)}.{nameof(GeraPagamento)}()",
                    $" -- "
                );
                _retornoQuasaZo = _quasaZoProxy.TransacaoCreditoCompleta
                (
                    valor,
                    numeroCupom,
                    tipoOperacao,
                    numeroParcelas,
                    valorParcela,
                    valorTaxaServico,
                    "N",
                    $"{"00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000",158}",
                    out _numeroControle
                );
            }
            // Success is the proxy return equal to TransacaoSucesso; any other code is reported as
            // false.
            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            // No receipt file is read for a failed or never-run payment.
            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso ? CarregaCupom() : string.Empty;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            // Confirms through the credit call with the number the caller supplies rather than
            // _numeroControle. Nothing happens after a failed payment.
            if (_retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
                _quasaZoProxy.ConfirmarCartaoCredito(numeroControle);
        }

        public void GeraFinalizacao()
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoCredito)}.{nameof(GeraFinalizacao)}()",
                $" -- "
            );
            // Unconditional, so the terminal transaction is finalized after refusals as well as
            // approvals.
            _quasaZoProxy.FinalizarTransacao();
        }

        private string CarregaCupom()
        {
            // An empty control number returns an empty receipt instead of passing 0 to Cupom,
            // which would read ULTIMO.PRN.
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                var cupom = new Cupom(Convert.ToInt32(_numeroControle.ToString()));
                return cupom.ComprovantePagamento;
            }
            return "";
        }
    }
}
