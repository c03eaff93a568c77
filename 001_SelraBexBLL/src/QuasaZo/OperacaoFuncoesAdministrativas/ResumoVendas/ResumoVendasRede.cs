/*
 * Requests a sales summary through the shared proxy. On success it loads the receipt named by the
 * returned control number and confirms the operation. Finalization and log capture run on both
 * outcomes. GeraCupom returns that receipt, or null when the summary failed or ResumoVenda never
 * ran, since the field starts unset.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;

namespace SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.ResumoVendas
{
    internal class ResumoVendasRede
    {
        private QUASAZOProxy _quasaZoProxy;
        /// <summary>
        /// Null until TransacaoResumirVenda assigns it through its out argument.
        /// </summary>
        private StringBuilder _numeroControle;
        private string DadosCupom;
        private string DadosLogTransacao;
        public ResumoVendasRede(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;
        }

        public bool ResumoVenda()
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(ResumoVendasRede)}.{nameof(ResumoVenda)}()",
                " - "
            );
            // The return code decides both the receipt load and the confirmation. The method's
            // boolean result is the same comparison.
            int retornoQuasaZo = _quasaZoProxy.TransacaoResumirVenda(out _numeroControle);
            if (retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(ResumoVendasRede)}.{nameof(ResumoVenda)}()",
                    " - "
                );
                // Loaded before confirming, so a receipt file that cannot be read throws before
                // confirmation and finalization.
                DadosCupom = CarregaCupom();

                SpeedTracer.Trace
                (
                    EnumTracer.Level2,
                    Environment.StackTrace,
                    $"{nameof(ResumoVendasRede)}.{nameof(ResumoVenda)}()",
                    " - "
                );
                // Confirms through the credit call with the same control number used to name the
                // receipt.
                _quasaZoProxy.ConfirmarCartaoCredito(_numeroControle);
            }

            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(ResumoVendasRede)}.GeraPagamento()",
                $" - "
            );
            // Runs after a failed summary too, so the terminal transaction is finalized either
            // way.
            _quasaZoProxy.FinalizarTransacao();
            DadosLogTransacao = _quasaZoProxy.LogUltimaTransacao("");

            return retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            return DadosCupom;
        }

        private string CarregaCupom()
        {
            // StringBuilder.ToString never returns null, so only the empty test decides. "000123"
            // becomes 123 and reads <dir>\000123.<PDV>.
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                Cupom cupom = new Cupom(Convert.ToInt32(_numeroControle.ToString()));

                SpeedTracer.Trace
                (
                    EnumTracer.Level3,
                    Environment.StackTrace,
                    $"{nameof(ResumoVendasRede)}.{nameof(CarregaCupom)}()",
                    " - "
                );
                return cupom.ComprovantePagamento;
            }
            return "";
        }
    }
}
