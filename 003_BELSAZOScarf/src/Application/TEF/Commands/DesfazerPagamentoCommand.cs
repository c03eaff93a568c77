/*
 * Carries payments to undo plus a flag saying whether to finalize afterwards.
 */
using BELSAZO.Scarf.Domain.TEF;
using System.Collections.Generic;

namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class DesfazerPagamentoCommand
    {
        public List<PagamentoEfetuado> Pagamentos { get; set; }
        public bool FinalizarAposDesfazer { get; set; }
    }
}
