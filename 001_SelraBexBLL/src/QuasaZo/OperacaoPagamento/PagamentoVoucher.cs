/*
 * Runs a voucher payment through the shared proxy. GeraPagamento stores the return code and
 * control number. GeraCupom and GeraConclusao act only when that code was success, and
 * GeraFinalizacao always finalizes. Confirmation uses the voucher-specific call rather than the
 * credit or debit one.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    public class PagamentoVoucher : IPagamento
    {
        private QUASAZOProxy _quasaZoProxy;
        private int _retornoQuasaZo;
        private StringBuilder _numeroControle = new StringBuilder();
        /// <summary>
        /// Zero while the control number is empty. A non-numeric value throws.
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

        public PagamentoVoucher(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoVoucher)}.{nameof(GeraPagamento)}()",
                $" -- "
            );
            // Only the amount and coupon are sent, followed by a 187-character field of spaces
            // ending in "S".
            _retornoQuasaZo = _quasaZoProxy.TransacaoVoucherCompleta
            (
                valor,
                numeroCupom,
                $"{"S",187}",
                out _numeroControle
            );

            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        public string GeraCupom()
        {
            // Reads the receipt file only after a success; otherwise returns an empty string.
            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso ? CarregaCupom() : string.Empty;
        }

        private string CarregaCupom()
        {
            // An empty control number returns an empty receipt instead of Cupom(0) reading
            // ULTIMO.PRN.
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                var cupom = new Cupom(Convert.ToInt32(_numeroControle.ToString()));
                return cupom.ComprovantePagamento;
            }
            return string.Empty;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            // Skipped after a failed payment. The number passed in by the caller is used instead
            // of the stored one.
            if (_retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
                 _quasaZoProxy.ConfirmarTransacaoVoucher(numeroControle);
        }

        public void GeraFinalizacao()
        {
            // Unconditional, so the terminal transaction is finalized on every outcome.
            _quasaZoProxy.FinalizarTransacao();
        }
    }
}
