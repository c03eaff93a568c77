/*
 * Its mask, length and value checks all return true, so Validate always sets Success to true and
 * leaves Message untouched.
 */
namespace SelraBex.BLL.Validadores
{
    public class ValidadorNull : Validador
    {
        public override bool MascaraValida()
        {
            return true;
        }

        public override bool ValorValido()
        {
            return true;
        }

        public override bool TamanhoValido()
        {
            return true;
        }
    }
}
