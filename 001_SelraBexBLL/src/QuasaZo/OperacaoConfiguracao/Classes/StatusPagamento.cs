/*
 * Carries a snapshot of a card payment's outcome in public, mutable fields. One constructor copies
 * nine given values as they are. The other derives the values from a completed payment and the
 * parameters it used: it reads the control number and receipt from the payment and everything else
 * from the parameters.
 */
using System;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;
using SelraBex.BLL.Parametros;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes
{
    public class StatusPagamento
    {
        public int NumeroControle;
        public TipoPagamento TipoCartaoPagamento;
        public int NumeroParcelas;
        public decimal ValorParcela;
        public decimal ValorEntrada;
        public DateTime Data;
        public decimal ValorMinimoParcela;
        public decimal ValorTransacao;
        public string CupomFiscal;

        public StatusPagamento(int numeroControle,
            TipoPagamento tipoPagamento,
            int numeroParcelas,
            decimal valorParcela,
            decimal valorEntrada,
            DateTime data,
            decimal valorMinimoParcela,
            decimal valorTransacao,
            string cupomFiscal)
        {
            NumeroControle = numeroControle;
            TipoCartaoPagamento = tipoPagamento;
            NumeroParcelas = numeroParcelas;
            ValorParcela = valorParcela;
            ValorEntrada = valorEntrada;
            Data = data;
            ValorMinimoParcela = valorMinimoParcela;
            ValorTransacao = valorTransacao;
            CupomFiscal = cupomFiscal;
        }

        /// <summary>
        /// Construtor da classe que monta o status de pagamento
        /// </summary>
        /// <param name="pagamento">Propriedades do pagamento realizado</param>
        /// <param name="parametrosPagamento">Parâmetros de pagamento que foram utilizados</param>
        public StatusPagamento(IPagamento pagamento, ParametrosPagamento parametrosPagamento)
        {
            NumeroControle = pagamento.NumeroControle;
            TipoCartaoPagamento = parametrosPagamento.TipoTransacao;
            NumeroParcelas = parametrosPagamento.NumeroParcelas;
            ValorParcela = parametrosPagamento.ValorParcela;
            // No down payment is read from the parameters on this path, so ValorEntrada is always
            // zero here.
            ValorEntrada = 0;
            Data = parametrosPagamento.Data;
            // The minimum installment is set to the installment value itself, so both fields hold
            // the same amount on this path.
            ValorMinimoParcela = parametrosPagamento.ValorParcela;
            ValorTransacao = parametrosPagamento.Valor;
            // GeraCupom runs once per construction; if it throws, the exception leaves this
            // constructor and no object is returned.
            CupomFiscal = pagamento.GeraCupom();
        }
    }
}
