using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;
using SelraBex.BLL.Parametros;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Cria o objeto de pagamento correspondente ao tipo de transação.
    /// </summary>
    public static class PagamentoFactory
    {
        /// <summary>
        /// Débito e crédito recebem os parâmetros de vitrine (pagamento dividido); tipo desconhecido gera PagamentoNull.
        /// </summary>
        public static IPagamento CriarPagamento(TipoPagamento tipoPagamento, QUASAZOProxy quasaZoProxy, ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            switch (tipoPagamento)
            {
                case TipoPagamento.Debito:
                    return new PagamentoDebito(quasaZoProxy, parametrosPagamentoVitrine);
                case TipoPagamento.Credito:
                    return new PagamentoCredito(quasaZoProxy, parametrosPagamentoVitrine);
                case TipoPagamento.Crediario:
                    return new PagamentoCrediario(quasaZoProxy);
                case TipoPagamento.Voucher:
                    return new PagamentoVoucher(quasaZoProxy);
                default:
                    return new PagamentoNull();
            }
        }
    }
}
