/*
 * Runs a debit card payment through the shared proxy, using the split call when the showcase
 * parameters exist and are marked split, and the plain call otherwise. The two proxy calls take
 * the date and the installment value in different positions, so each argument list follows its own
 * signature. The return code gates the receipt load and the debit confirmation, while finalization
 * always runs.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;
using SelraBex.BLL.Extension;
using SelraBex.BLL.Parametros;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    public class PagamentoDebito : IPagamento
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


        public PagamentoDebito(QUASAZOProxy quasaZoProxy, ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            _quasaZoProxy = quasaZoProxy;
            _parametrosPagamentoVitrine = parametrosPagamentoVitrine;
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            // EhSplitPagamento true with non-null parameters chooses TransacaoDebitoCompletaSplit;
            // anything else chooses TransacaoDebitoCompleta.
            if (_parametrosPagamentoVitrine != null && _parametrosPagamentoVitrine.EhSplitPagamento)
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoDebito)}.{nameof(GeraPagamento)}()-Split",
                    $" -- "
                );
                // Here valorParcela comes before data. The last text argument is right-aligned to
                // 148 characters, so the literal keeps its right end.
                _retornoQuasaZo = _quasaZoProxy.TransacaoDebitoCompletaSplit(
                valor,
                numeroCupom,
                tipoOperacao,
                numeroParcelas,  //numeroParcelas
                sequenciaParcela,
                valorParcela,
                data,  //data
                valorTaxaServico, //valorTaxaServico
                "N",
                $"{"000000000000000000000000000003",148}",
                out _numeroControle,
                _parametrosPagamentoVitrine);

            }
            else
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(PagamentoDebito)}.{nameof(GeraPagamento)}()",
                    $" -- "
                );
                // Here data comes before valorParcela, the reverse of the split call above.
                _retornoQuasaZo = _quasaZoProxy.TransacaoDebitoCompleta(
                valor,
                numeroCupom,
                tipoOperacao,
                numeroParcelas,  //numeroParcelas
                sequenciaParcela,
                data,  //data
                valorParcela,
                valorTaxaServico, //valorTaxaServico
                "N",
                $"{"000000000000000000000000000003",148}",
                out _numeroControle);

            }

            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            // The receipt is read from disk only when the stored return code is success.
            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso ? CarregaCupom() : string.Empty;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            // Confirms through the debit call with the caller's number, and only after a
            // successful payment.
            if (_retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
                _quasaZoProxy.ConfirmarCartaoDebito(numeroControle);
        }

        public void GeraFinalizacao()
        {
            // Finalizes on every outcome.
            _quasaZoProxy.FinalizarTransacao();
        }

        private string CarregaCupom()
        {
            // An empty control number gives an empty receipt rather than Cupom(0) reading
            // ULTIMO.PRN.
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                var cupom = new Cupom(NumeroControle);
                return cupom.ComprovantePagamento;
            }
            return string.Empty;
        }
    }
}
