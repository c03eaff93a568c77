/*
 * Holds one completed card payment and builds it from a status object; Criar returns null when
 * there is no status or when its control number is zero.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;

namespace BELSAZO.Scarf.Domain.TEF
{
    public class PagamentoEfetuado
    {
        public string Nsu { get; set; }
        public decimal Valor { get; set; }
        public string TextoComprovante { get; set; }
        public TipoTransacao TipoTransacao { get; set; }
        public static PagamentoEfetuado Criar(StatusPagamento pgto)
        {
            if (pgto is null)
            {
                return null;
            }

            if (pgto.NumeroControle == 0)
            {
                return null;
            }

            // A NumeroControle of 123456 becomes the Nsu "123456"; TextoComprovante and
            // TipoTransacao stay unset.
            return new PagamentoEfetuado()
            {
                Nsu = pgto.NumeroControle.ToString(),
                Valor = pgto.ValorTransacao
            };
        }
    }
}
