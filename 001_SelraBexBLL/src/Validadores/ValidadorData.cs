/*
 * Accepts dates typed as MM/YY or DD/MM/YY. The pattern is checked by regex, and for the full form
 * the day must also exist in that month. Value limits are switched off.
 */
using System;
using System.Text.RegularExpressions;

namespace SelraBex.BLL.Validadores
{
    public class ValidadorData : Validador
    {
        public override bool ValorValido()
        {
            return true;
        }

        public override bool MascaraValida()
        {
            // validacao via regex
            string mes = @"(0[1-9]|1[012])/([0-9]{2})";
            string dia = $"(0[1-9]|[12][0-9]|3[01])";

            string dataCheia = $@"{dia}/{mes}";

            Mask = $@"{mes}|{dataCheia}";

            Regex regex = new Regex(Mask);
            bool success = regex.Match(Value).Success;

            if (success)
            {
                DateTime data = new DateTime();
                // Only values longer than five characters reach this check, so MM/YY relies on the
                // regex alone.
                if (Value.Length > 5)
                {
                    var parts = Value.Split('/');
                    if (parts.Length > 2)
                        success = DateTime.TryParse(string.Format($"{DateTime.Today.Year.ToString().Substring(0, 2)}{parts[2]}-{parts[1]}-{parts[0]}"), out data);
                }
            }

            if (!success)
                Message = "DATA INVÁLIDA!";

            return success;
        }
    }
}
