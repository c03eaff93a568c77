using System;
using System.Globalization;
using System.Linq;

namespace SelraBex.BLL.Formatadores
{
    /// <summary>
    /// Conversões de texto usadas pelas máscaras de tela e pelos comandos do QuasaZo.
    /// </summary>
    public static class Conversor
    {
        /// <summary>
        /// Converte o texto em inteiro; devolve o padrão quando o texto não é um número.
        /// </summary>
        public static int ToIntDef(string texto, int padrao)
        {
            int valor;
            return int.TryParse(texto, NumberStyles.Integer, CultureInfo.CurrentCulture, out valor) ? valor : padrao;
        }

        /// <summary>
        /// Converte o texto em decimal (ex.: "1500" = 1500); devolve o padrão quando o texto não é um número.
        /// </summary>
        public static decimal ToDecimalDef(string texto, decimal padrao)
        {
            decimal valor;
            return decimal.TryParse(texto, NumberStyles.Number, CultureInfo.CurrentCulture, out valor) ? valor : padrao;
        }

        /// <summary>
        /// Formata o valor com o número de casas decimais informado, sem separador de milhar.
        /// </summary>
        public static string DecimalToString(decimal valor, int casasDecimais)
        {
            return valor.ToString("F" + casasDecimais, CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Retira do texto tudo o que não for dígito (texto nulo resulta em vazio).
        /// </summary>
        public static string RemoveTodosNaoDigitos(string texto)
        {
            return new string((texto ?? string.Empty).Where(c => c >= '0' && c <= '9').ToArray());
        }
    }
}
