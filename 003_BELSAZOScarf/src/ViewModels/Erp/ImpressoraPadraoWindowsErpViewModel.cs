/*
 * Wraps the single Texto string of a default-printer request.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressoraPadraoWindowsErpViewModel
    {
        public string Texto { get; set; }
    }
}
