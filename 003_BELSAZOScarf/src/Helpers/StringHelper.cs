using System.Collections.Generic;

namespace BELSAZO.Scarf.Helpers
{
    public static class StringHelper
    {
        /// <summary>
        /// Cuts the text into consecutive pieces of at most tamanho characters; the last one may be
        /// shorter. Null or empty text gives no piece.
        /// </summary>
        public static IEnumerable<string> Split(string texto, int tamanho)
        {
            if (string.IsNullOrEmpty(texto))
                yield break;

            for (int inicio = 0; inicio < texto.Length; inicio += tamanho)
                yield return texto.Substring(inicio, System.Math.Min(tamanho, texto.Length - inicio));
        }
    }
}
