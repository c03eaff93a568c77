/*
 * Links a status code string to a TipoComportamento value.
 */
using BELSAZO.Scarf.Domain.Enums;

namespace BELSAZO.Scarf.Domain.Entities.MIDe
{
    public class Comportamento
    {
        public string cStat { get; set; }
        public TipoComportamento TipoComportamento { get; set; }
    }
}
