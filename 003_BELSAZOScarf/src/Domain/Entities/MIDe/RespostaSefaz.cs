/*
 * Base response holding status code, reason, protocol number and return time, all strings.
 */
namespace BELSAZO.Scarf.Domain.Entities.MIDe
{
    public class RespostaSefaz
    {
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string nProt { get; set; }
        public string dhRetorno { get; set; }
    }
}
