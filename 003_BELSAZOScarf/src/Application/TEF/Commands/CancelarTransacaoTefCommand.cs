/*
 * A receipt command that adds nothing to its base's printer and company.
 */
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Domain.TEF.Comprovante;

namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class CancelarTransacaoTefCommand : ImpressaComprovanteTefBase
    {
    }
}
