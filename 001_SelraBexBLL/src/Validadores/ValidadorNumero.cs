/*
 * Validates a field by matching Value against a digits regex before the base class runs its length
 * and value checks.
 */
using System.Text.RegularExpressions;

namespace SelraBex.BLL.Validadores
{
    public class ValidadorNumero : Validador
    {
        private string _descricaoCampo;

        /// <summary>
        /// descricaoCampo names the field in the failure message, giving "{descricaoCampo}
        /// INVÁLIDO".
        /// </summary>
        public ValidadorNumero(string descricaoCampo)
        {
            _descricaoCampo = descricaoCampo;
        }

        public override bool MascaraValida()
        {
            // Mask is reassigned on every call, replacing anything set from outside.
            Mask = "^[0-9]*";
            Regex regex = new Regex(Mask);

            bool success = regex.Match(Value).Success;            

            if(!success)
                Message = $"{_descricaoCampo} INVÁLIDO";

            return success;
        }
    }
}
