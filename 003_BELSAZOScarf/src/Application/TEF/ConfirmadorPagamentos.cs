/*
 * Confirms each payment with the terminal library held by NotificadorUI at construction, passing
 * the payment's index as its position, its NSU as an Int32 and its mapped payment type. Finalizing
 * is left to the caller.
 */
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Infrastructure.Logging;
using static BELSAZO.Scarf.Domain.TEF.TipoTransacaoExtensions;

namespace BELSAZO.Scarf.Application.TEF
{
    public class ConfirmadorPagamentos : IProcessadorPagamentos
    {
        private readonly IDTef tef;

        public ConfirmadorPagamentos()
        {
            tef = NotificadorUI.Instance.QuasaZo;
        }

        public void Executar(TransacaoEletronicaConfirmacao confirmacao)
        {
            var localChamada = LocalChamada.CONFIRMA;

            for (int pos = 0; pos < confirmacao.Pagamentos.Count; pos++)
            {
                var p = confirmacao.Pagamentos[pos];
                var tipo = p.TipoTransacao.ObterTipoPagamento();

                // An NSU that won't convert, such as 3000000000, throws and leaves later payments
                // unconfirmed.
                tef.ConcluiTransacao(localChamada, pos, System.Convert.ToInt32(p.Nsu), tipo);
            }
        }
    }
}
