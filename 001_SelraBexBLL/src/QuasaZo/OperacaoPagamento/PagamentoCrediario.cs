/*
 * Runs a store credit-plan payment through the shared proxy as an IPagamento. GeraPagamento sends
 * the transaction and keeps the return code and control number. GeraCupom and GeraConclusao act
 * only when that code was success, and GeraFinalizacao finalizes in every case. Confirmation uses
 * the debit call with the control number the caller passes in, not the stored one.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    public class PagamentoCrediario : IPagamento
    {
        private QUASAZOProxy _quasaZoProxy;
        private int _retornoQuasaZo;
        private StringBuilder _numeroControle = new StringBuilder();
        /// <summary>
        /// Zero while the control number is empty. A non-numeric value throws in Convert.ToInt32.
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

        public PagamentoCrediario(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoCrediario)}.{nameof(GeraPagamento)}()",
                $" -- "
            );

            // The operation type and installment sequence are not sent. The fixed "N" flag and a
            // field of 158 spaces, produced by right-aligning an empty string, fill the last two
            // text slots.
            _retornoQuasaZo = _quasaZoProxy.TransacaoCrediarioCompleta
            (
                valor,
                numeroCupom,
                numeroParcelas,
                data,
                valorParcela,
                valorTaxaServico,
                "N",
                $"{"",158}",
                out _numeroControle
            );

            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            // Touches the disk only after a success; any other return code gives an empty receipt.
            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso ? CarregaCupom() : string.Empty;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            // Skipped after a failed payment, so a refused transaction is never confirmed.
            if (_retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
                _quasaZoProxy.ConfirmarCartaoDebito(numeroControle);
        }

        public void GeraFinalizacao()
        {
            _quasaZoProxy.FinalizarTransacao();
        }

        private string CarregaCupom()
        {
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                // Goes through the NumeroControle property, so a non-numeric control number throws
                // here.
                var cupom = new Cupom(NumeroControle);
                return cupom.ComprovantePagamento;
            }
            return string.Empty;
        }
    }
}
