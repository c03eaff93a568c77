/*
 * Groups a total and an installment amount as decimals, an installment count and a
 * first-installment term as integers, and the TEF operation and transaction types for a payment
 * request.
 */
using BELSAZO.Scarf.Domain.TEF;

namespace BELSAZO.Scarf.DataContracts
{
    public class EfetuarPagamentoTefCommand
    {
        public decimal ValorTotal { get; set; }
        public decimal ValorParcela { get; set; }
        public int QuantidadeParcelas { get; set; }
        public int PrazoPrimeiraParcela { get; set; }
        public TipoOperacao TipoOperacao { get; set; }
        public TipoTransacao TipoTransacao { get; set; }
    }
}
