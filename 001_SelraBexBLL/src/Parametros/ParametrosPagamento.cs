/*
 * Carries the inputs for one payment operation: transaction type, amount, coupon number,
 * installment count and sequence, per-installment value, service fee, date and the LocalChamada
 * value. The properties are plain setters with no checks, so the caller must keep the installment
 * fields consistent with Valor.
 */
using System;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;

namespace SelraBex.BLL.Parametros
{
    public class ParametrosPagamento
    {
        public TipoPagamento TipoTransacao { get; set; }        
        public decimal Valor { get; set; }
        public int NumeroCupom { get; set; }
        public string TipoOperacao { get; set; }
        public int NumeroParcelas { get; set; }
        public int SequenciaParcela { get; set; }
        public DateTime Data { get; set; }
        public decimal ValorParcela { get; set; }
        public decimal ValorTaxaServico { get; set; }        
        public LocalChamada LocalChamada { get; set; }
    }
}
