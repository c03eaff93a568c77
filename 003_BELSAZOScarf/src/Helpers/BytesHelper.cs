using System.Text;

namespace BELSAZO.Scarf.Helpers
{
    /// <summary>
    /// Text to printer bytes: one byte per character in code page 850 (Latin, the code page of
    /// the Brazilian receipt printers), so control characters pass unchanged.
    /// </summary>
    public class BytesHelper
    {
        private static readonly Encoding codificacao = Encoding.GetEncoding(850);

        public byte[] RetornarBytes(string texto)
        {
            return codificacao.GetBytes(texto ?? string.Empty);
        }

        public byte[] ConcatenarBytes(byte[] bytes, string texto)
        {
            return ConcatenarBytes(bytes, RetornarBytes(texto));
        }

        public byte[] ConcatenarBytes(byte[] primeiro, byte[] segundo)
        {
            var resultado = new byte[primeiro.Length + segundo.Length];
            primeiro.CopyTo(resultado, 0);
            segundo.CopyTo(resultado, primeiro.Length);
            return resultado;
        }
    }
}
