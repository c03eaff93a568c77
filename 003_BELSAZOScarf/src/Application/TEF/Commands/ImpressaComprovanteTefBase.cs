/*
 * Base for receipt commands: the printer name and the company printed on the receipt.
 */
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Domain.TEF.Comprovante;

namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class ImpressaComprovanteTefBase
    {
        public string NomeImpressora { get; set; }
        public EmpresaComprovante Empresa { get; set; }
    }
}
