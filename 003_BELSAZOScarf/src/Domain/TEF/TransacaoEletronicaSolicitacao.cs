using System.Collections.Generic;

namespace BELSAZO.Scarf.Domain.TEF
{
    /// <summary>
    /// Card-payment request: the fields of EfetuarPagamentoTefCommand plus the optional split
    /// payment ("vitrine").
    /// </summary>
    public class TransacaoEletronicaSolicitacao
    {
        public decimal ValorTotal { get; set; }
        public decimal ValorParcela { get; set; }
        public int QuantidadeParcelas { get; set; }
        public int PrazoPrimeiraParcela { get; set; }
        public TipoOperacao TipoOperacao { get; set; }
        public TipoTransacao TipoTransacao { get; set; }
        public TransacaoEletronicaSplitPagamento SplitPagamento { get; set; }

        /// <summary>
        /// Returns the reasons the request cannot go to the terminal; empty when valid.
        /// </summary>
        public List<string> Validar()
        {
            var motivos = new List<string>();

            if (ValorTotal <= 0)
                motivos.Add("O valor total da transação deve ser maior que zero.");

            if (TipoTransacao == TipoTransacao.Desconhecido)
                motivos.Add("O tipo da transação (débito, crédito ou voucher) não foi informado.");

            if (QuantidadeParcelas < 1)
                motivos.Add("A quantidade de parcelas deve ser ao menos 1.");

            if (PrazoPrimeiraParcela < 0)
                motivos.Add("O prazo da primeira parcela não pode ser negativo.");

            return motivos;
        }
    }
}
