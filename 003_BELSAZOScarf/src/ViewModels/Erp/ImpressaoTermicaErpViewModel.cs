/*
 * Thermal print request with every field a string, including Logomarcas and UrlBlobLogomarcas,
 * which ImpressaoTermicaViewModel holds as string arrays.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressaoTermicaErpViewModel
    {
        public string Arquivo { get; set; }
        public string Porta { get; set; }
        public string Usb { get; set; }
        public string Logomarcas { get; set; }
        public string UrlBlobLogomarcas { get; set; }
        public string CaminhoVirtual { get; set; }
        public string LinguagemImpressora { get; set; }
    }
}
