/*
 * Non-fiscal print request whose options epson_plus, textOnly and linha_a_linha are strings,
 * unlike the bool options of ImpressaoNaoFiscalViewModel.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressaoNaoFiscalErpViewModel
    {
        public string conteudo { get; set; }
        public string printer { get; set; }
        public string epson_plus { get; set; }
        public string textOnly { get; set; }
        public string linha_a_linha { get; set; }
        public int page_height { get; set; }
        public string porta { get; set; }
    }
}
