/*
 * Accepts any mask and value, so only the base length limits can fail.
 */
namespace SelraBex.BLL.Validadores
{
    public class ValidadorString : Validador
    {
        public override bool ValorValido()
        {
            return true;
        }

        public override bool MascaraValida()
        {
            return true;
        }
    }
}
