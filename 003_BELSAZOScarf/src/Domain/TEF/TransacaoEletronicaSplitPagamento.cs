using SelraBex.BLL.Parametros;
using System.Collections.Generic;
using System.Linq;

namespace BELSAZO.Scarf.Domain.TEF
{
    /// <summary>
    /// Split payment ("vitrine"): the items sold and the receivers that share the amount.
    /// </summary>
    public class TransacaoEletronicaSplitPagamento
    {
        public List<ParametrosPagamentoVitrineItens> Itens { get; set; }
        public List<ParametrosPagamentoVitrineReceber> Recebedores { get; set; }
    }

    public static class TransacaoEletronicaSplitPagamentoExtension
    {
        /// <summary>
        /// No split gives null, which the library takes as a plain payment.
        /// </summary>
        public static ParametrosPagamentoVitrine ObterParametrosVitrine(this TransacaoEletronicaSplitPagamento split)
        {
            if (split == null)
                return null;

            return new ParametrosPagamentoVitrine
            {
                QuantidadeItensVitrine = split.Itens?.Count ?? 0,
                ParametrosPagamentoVitrineItens = split.Itens ?? new List<ParametrosPagamentoVitrineItens>(),
                ParametrosPagamentoVitrineReceber = split.Recebedores ?? new List<ParametrosPagamentoVitrineReceber>()
            };
        }
    }
}
