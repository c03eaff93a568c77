/*
 * Transaction kinds, with Desconhecido as 0 and the default; ObterTipoPagamento maps them to a
 * library payment type.
 */
namespace BELSAZO.Scarf.Domain.TEF
{
    public enum TipoTransacao
    {
        Desconhecido = 0,
        Debito = 1,
        Credito = 2,
        Voucher = 3
    }
}
