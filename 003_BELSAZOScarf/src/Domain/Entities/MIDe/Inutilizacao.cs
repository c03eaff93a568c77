/*
 * Extends RespostaSefaz with a justification, access key and compressed XML.
 */
namespace BELSAZO.Scarf.Domain.Entities.MIDe
{
    public class Inutilizacao : RespostaSefaz
    {
        public string Justificativa { get; set; }
        public string chNFe { get; set; }
        public string XmlCompactado { get; set; }
    }
}
