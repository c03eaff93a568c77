/*
 * A receipt-printing command that also carries the list of payments to confirm.
 */
using BELSAZO.Scarf.Domain.TEF;
using System.Collections.Generic;
using BELSAZO.Scarf.Domain.TEF.Comprovante;

namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class ConfirmarPagamentoCommand : ImpressaComprovanteTefBase
    {
        public List<PagamentoEfetuado> Pagamentos { get; set; }
    }
}
