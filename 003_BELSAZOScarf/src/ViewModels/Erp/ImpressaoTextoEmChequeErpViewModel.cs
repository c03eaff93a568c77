/*
 * Port, text and printer type id for printing free text on a cheque printer.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressaoTextoEmChequeErpViewModel
    {
        public string porta { get; set; }
        public string texto { get; set; }
        public int id_tipo_impressora { get; set; }
    }
}
