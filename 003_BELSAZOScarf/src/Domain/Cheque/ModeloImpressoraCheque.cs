/*
 * Values start at 1, so default(ModeloImpressoraCheque), which is 0, matches no named model.
 */
namespace BELSAZO.Scarf.Domain.Cheque
{
    public enum ModeloImpressoraCheque
    {
        SotomaqSS100 = 1,
        BematechDP20 = 2
    }
}
