/*
 * Extends RespostaSefaz with the access key, DANFE text and URL, compressed XML and a
 * Comportamento.
 */
namespace BELSAZO.Scarf.Domain.Entities.MIDe
{
    public class Autorizacao : RespostaSefaz
    {
        public string chNFe { get; set; }
        public string Danfe { get; set; }
        public string xUrlDanfe { get; set; }
        public string XmlCompactado { get; set; }
        public Comportamento Comportamento { get; set; }
    }
}
