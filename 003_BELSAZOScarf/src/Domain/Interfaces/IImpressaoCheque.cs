/*
 * Contract for cheque printing: print a formatted cheque, print free text, and check a cheque's
 * data, returning a bool.
 */
using BELSAZO.Scarf.ViewModels;

namespace BELSAZO.Scarf.Domain.Interfaces
{
    public interface IImpressaoCheque
    {
        void ImprimirCheque(ImpressaoChequeViewModel cheque);
        void ImprimirTextoNaoFormatado(ImpressaoTextoEmChequeViewModel dadosImpressao);
        bool ValidarInformacoes(ImpressaoChequeViewModel cheque);
    }
}
