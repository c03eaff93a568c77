/*
 * Carries a printer name, an image string and an image URL string.
 */
namespace BELSAZO.Scarf.DataContracts.Commands
{
    public class MensagemServiceBusImpressaoCommand
    {
        public string Impressora { get; set; }
        public string Imagem { get; set; }
        public string UrlImagem { get; set; }
    }
}
