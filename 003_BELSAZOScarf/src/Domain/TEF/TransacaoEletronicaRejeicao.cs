/*
 * Wraps one rejection reason as text that is fixed once the object is built.
 */
namespace BELSAZO.Scarf.Domain.TEF
{
    public class TransacaoEletronicaRejeicao
    {
        public string Motivo { get; private set; }

        public TransacaoEletronicaRejeicao(string motivo)
        {
            Motivo = motivo;
        }
    }
}
