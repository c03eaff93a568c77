/*
 * A receipt command with the receipt text and an NSU that TefService uses as the fallback PDF file
 * name.
 */
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Domain.TEF.Comprovante;

namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class ImprimirComprovanteTefCommand : ImpressaComprovanteTefBase
    {
        public string Nsu { get; set; }
        public string TextoComprovante { get; set; }
    }
}
