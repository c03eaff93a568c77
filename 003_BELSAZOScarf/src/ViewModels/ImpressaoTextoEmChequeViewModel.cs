/*
 * Port and content read by ImprimirTextoNaoFormatado, plus the cheque printer model.
 */
using BELSAZO.Scarf.Domain.Cheque;

namespace BELSAZO.Scarf.ViewModels
{
    public class ImpressaoTextoEmChequeViewModel
    {
        public string PortaImpressora { get; set; }
        public ModeloImpressoraCheque ModeloImpressora { get; set; }
        public string Conteudo { get; set; }
    }
}
