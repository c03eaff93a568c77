/*
 * Pairs a Comportamento with a justification string.
 */
namespace BELSAZO.Scarf.Domain.Entities.MIDe
{
    public class Cancelamento
    {
        public Comportamento Comportamento { get; set; }
        public string Justificativa { get; set; }
    }
}
