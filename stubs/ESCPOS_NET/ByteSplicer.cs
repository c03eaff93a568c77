// Stand-in for the ESCPOS_NET package (not served): ByteSplicer.Combine, as ImpressaoNaoFiscalService calls it.
using System.IO;

namespace ESCPOS_NET.Utilities
{
    public static class ByteSplicer
    {
        /// <summary>The arrays one after another; null entries are skipped.</summary>
        public static byte[] Combine(params byte[][] arrays)
        {
            var saida = new MemoryStream();
            foreach (var bytes in arrays)
                if (bytes != null)
                    saida.Write(bytes, 0, bytes.Length);
            return saida.ToArray();
        }
    }
}
