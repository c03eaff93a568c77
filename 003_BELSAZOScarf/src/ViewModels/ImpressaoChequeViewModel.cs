/*
 * Cheque data read by ImpressaoChequeBematechDP20, which validates Banco and PortaImpressora and
 * sends Banco, Valor, Favorecido, Cidade and Data, all strings, to the printer.
 */
using BELSAZO.Scarf.Domain.Cheque;

namespace BELSAZO.Scarf.ViewModels
{
    public class ImpressaoChequeViewModel
    {
        public string Banco { get; set; }
        public string Valor { get; set; }
        public string Favorecido { get; set; }
        public string Cidade { get; set; }
        public string Data { get; set; }
        public string PortaImpressora { get; set; }
        public ModeloImpressoraCheque ModeloImpressora { get; set; }
    }
}
