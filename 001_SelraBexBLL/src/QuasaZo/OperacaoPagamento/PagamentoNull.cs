/*
 * A no-op IPagamento: payment always fails, the receipt is empty, the control number is zero, and
 * conclusion and finalization do nothing. Callers can follow the usual call sequence without null
 * checks.
 */
using System;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    public class PagamentoNull : IPagamento
    {
        public int NumeroControle
        {
            get { return 0; }
        }

        public void GeraConclusao(StringBuilder numeroControle)
        {
            
        }

        public string GeraCupom()
        {
            return string.Empty;
        }

        public void GeraFinalizacao()
        {
            
        }

        public bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico)
        {
            return false;
        }
    }
}
