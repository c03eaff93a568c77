/*
 * Thermal print data: a port flag, the port, content, arrays of logo names and blob URLs, and a
 * logo URL prefix.
 */
namespace BELSAZO.Scarf.ViewModels
{
    public class ImpressaoTermicaViewModel
    {
        public bool ImprimeNaPorta { get; set; }
        public string PortaImpressora { get; set; }
        public string Conteudo { get; set; }
        public string[] Logomarcas { get; set; }
        public string[] UrlBlobLogomarcas { get; set; }
        public string PrefixoUrlLogomarca { get; set; }
    }
}
