/*
 * Runs a purchase with withdrawal through the shared proxy. The purchase amount and a second
 * amount taken from valorParcela go in one complete call, which sets the return code and control
 * number. GeraCupom loads the receipt only after success and writes it to the trace. GeraConclusao
 * confirms through the debit call only after success. GeraFinalizacao traces and finalizes in
 * every case.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    internal class PagamentoSaque : IPagamento
    {
        private QUASAZOProxy _quasaZoProxy;
        private int _retornoQuasaZo;
        private StringBuilder _numeroControle = new StringBuilder();
        public int NumeroControle
        {
            get
            {
                // Zero while the control number is empty. A non-numeric value throws in
                // Convert.ToInt32.
                if (string.IsNullOrEmpty(_numeroControle.ToString()))
                    return 0;

                return Convert.ToInt32(_numeroControle.ToString());
            }
        }

        public PagamentoSaque(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;
        }

        public bool GeraPagamento(decimal valor,
                                  int numeroCupom,
                                  string tipoOperacao,
                                  int numeroParcelas,
                                  int sequenciaParcela,
                                  DateTime data,
                                  decimal valorParcela,
                                  decimal valorTaxaServico)
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoSaque)}.{nameof(GeraPagamento)}()",
                $" -- "
            );

            // Only the amount, second amount, coupon and the fixed "N" flag are sent. The
            // operation type, installments, sequence, date and fee are not used.
            // FuncoesAdministrativas supplies the withdrawal amount through valorParcela.
            _retornoQuasaZo = _quasaZoProxy.TransacaoCompraSaqueCompleta
            (
                valor,
                valorParcela,
                numeroCupom,
                "N",
                out _numeroControle
            );

            return _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso;
        }

        /// <summary>
        /// The receipt is loaded once, only after a successful payment; otherwise it is empty.
        /// </summary>
        public string GeraCupom()
        {
            var cupom = _retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso ? CarregaCupom() : "";
            // The whole receipt text is placed in the trace message, so its size follows the
            // receipt.
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoSaque)}.{nameof(GeraCupom)}()",
                $"Cupom: {cupom}"
            );
            return cupom;
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            // Skipped after a failed payment, so only approved withdrawals are confirmed.
            if (_retornoQuasaZo == (int)EnumRetorno.TransacaoSucesso)
                 _quasaZoProxy.ConfirmarCartaoDebito(numeroControle);
        }

        public void GeraFinalizacao()
        {
            SpeedTracer.Trace
            (
                EnumTracer.Level2,
                Environment.StackTrace,
                $"{nameof(PagamentoSaque)}.{nameof(GeraFinalizacao)}()",
                $" -- "
            );
            // Finalizes whatever the payment result.
            _quasaZoProxy.FinalizarTransacao();
        }

        private string CarregaCupom()
        {
            // An empty control number yields "" without reading any file.
            if (_numeroControle.ToString() != null && _numeroControle.ToString() != "")
            {
                var cupom = new Cupom(Convert.ToInt32(_numeroControle.ToString()));
                return cupom.ComprovantePagamento;
            }
            return "";
        }
    }
}
