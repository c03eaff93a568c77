/*
 * Describes a payment built from listed items and the receivers it is split among. Each item has a
 * value, description, quantity and code. Each receiver is identified by a CNPJ and carries a
 * value, a type and a store-only value.
 */
using System.Collections.Generic;
using System.Linq;

namespace SelraBex.BLL.Parametros
{
    public class ParametrosPagamentoVitrine
    {
        public decimal QuantidadeItensVitrine { get; set; }
        public IEnumerable<ParametrosPagamentoVitrineItens> ParametrosPagamentoVitrineItens { get; set; }
        /// <summary>
        /// Fixed at 2 and read-only, whatever ParametrosPagamentoVitrineReceber actually holds.
        /// </summary>
        public int QuantidadeRecebedores { get { return 2; } }
        public IEnumerable<ParametrosPagamentoVitrineReceber> ParametrosPagamentoVitrineReceber { get; set; }
        /// <summary>
        /// Computed on every read. It is true only when both the item and receiver sequences are
        /// non-null and each yields at least one element.
        /// </summary>
        public bool EhSplitPagamento
        {
            get {
                if (ParametrosPagamentoVitrineItens == null || !ParametrosPagamentoVitrineItens.Any())
                    return false;

                if (ParametrosPagamentoVitrineReceber == null || !ParametrosPagamentoVitrineReceber.Any())
                    return false;

                return true;
            }
        }
    }

    public class ParametrosPagamentoVitrineItens
    {
        public decimal Valor { get; set; }
        public string Descricao { get; set; }
        public decimal Quantidade { get; set; }
        public long Codigo { get; set; }
    }

    public class ParametrosPagamentoVitrineReceber
    {
        public string CNPJ { get; set; }
        public decimal Valor { get; set; }
        public int Tipo { get; set; }
        public decimal ValorApenasParaLoja { get; set; }
    }
}
