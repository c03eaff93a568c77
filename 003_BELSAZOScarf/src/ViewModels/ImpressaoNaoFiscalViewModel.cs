/*
 * Non-fiscal print settings: content, printer name and port, page height, and bool options for
 * Epson Plus, text-only and line-by-line printing.
 */
namespace BELSAZO.Scarf.ViewModels
{
    public class ImpressaoNaoFiscalViewModel
    {
        public string Conteudo { get; set; }
        public string NomeImpressora { get; set; }
        public bool ImpressaoEpsonPlus { get; set; }
        public bool ImprimeSomenteTexto { get; set; }
        public bool ImprimeLinhaALinha { get; set; }
        public int AlturaPagina { get; set; }
        public string PortaImpressora { get; set; }
    }
}
