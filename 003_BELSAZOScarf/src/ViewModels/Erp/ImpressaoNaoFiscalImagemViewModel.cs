/*
 * Base64 image and printer name; FinalizarImpressao defaults to true when unset.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressaoNaoFiscalImagemViewModel
    {
        public string Base64Image { get; set; }
        public string NomeImpressora { get; set; }
        public bool FinalizarImpressao { get; set; } = true;
    }
}
