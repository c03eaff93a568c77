/*
 * Groups the administrative terminal operations on one proxy passed in by the caller, and exposes
 * the receipt of the latest one through DadosCupom. Reprint, cancellation and sales summary set
 * that receipt. Credit-plan simulation, prize redemption and purchase with withdrawal leave it
 * unchanged. Cancellation builds a PagamentoCancelamento, which works with its own proxy rather
 * than this one.
 */
using System;
using System.Text;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoCupom;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.Cancelamento;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.ResumoVendas;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;
using SelraBex.BLL.Extension;

namespace SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas
{
    public class FuncoesAdministrativas
    {
        private QUASAZOProxy _quasaZoProxy;
        private StringBuilder _numeroControle;
        private string _dadosCupom;

        public string DadosCupom => _dadosCupom;

        public FuncoesAdministrativas(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;            
        }

        public void SimulacaoCrediario(decimal valorTransacao, int numeroCupom)
        {
            // The control number comes back through the out argument into _numeroControle. No
            // receipt is loaded for a simulation.
            _quasaZoProxy.SimulacaoCrediario
                    (
                        valorTransacao,
                        numeroCupom,
                        out _numeroControle
                    );
        }

        public void ResgatarPremioCielo()
        {
            _quasaZoProxy.ResgatarCieloPremio();
        }

        public void ReimprimirUltimoCupom()
        {
            // A successful reprint reads ULTIMO.PRN through Cupom(0). Any other return clears the
            // receipt, so DadosCupom never holds an older text after a failed reprint.
            if (_quasaZoProxy.TransacaoReimprimeCupom() == (int)EnumRetorno.TransacaoSucesso)
                _dadosCupom = CarregarCupom();
            else
                _dadosCupom = string.Empty;
        }

        public PagamentoCancelamento CancelaPagamentoTransacao(decimal valor, int numeroCupom)
        {
            PagamentoCancelamento pagamento = new PagamentoCancelamento();
            // The amount and coupon are passed, but the cancellation does not send them. On
            // failure null is returned and DadosCupom keeps its previous value.
            if (!pagamento.GeraPagamento(valor, numeroCupom, "", 0, 0, DateTime.Now, decimal.Zero, decimal.Zero))
                return null;

            _dadosCupom = pagamento.GeraCupom();

            return pagamento;
        }

        public void RealizaCompraSaque(decimal valorCompra, int numeroCupom, decimal valorSaque)
        {
            PagamentoSaque pagamento = new PagamentoSaque(_quasaZoProxy);
            // The withdrawal amount travels in the valorParcela slot, which PagamentoSaque sends
            // as its second amount.
            pagamento.GeraPagamento(valorCompra, numeroCupom, "", 0, 0, DateTime.Now, valorSaque, decimal.Zero);
        }

        public void ResumoVendas()
        {
            ResumoVendasRede resumo = new ResumoVendasRede(_quasaZoProxy);
            resumo.ResumoVenda();

            // Assigned even when the summary failed; in that case ResumoVendasRede returns null,
            // so DadosCupom becomes null.
            _dadosCupom = resumo.GeraCupom();
        }

        private string CarregarCupom()
        {
            Cupom cupom = new Cupom(0);
            return cupom.ComprovantePagamento;
        }        
    }
}
