// Stand-in for the ESCPOS_NET package (not served): the EPSON ESC/POS emitter members that
// ImpressaoNaoFiscalService calls. PrintImage turns the picture into a real 1-bit raster.
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.PixelFormats;
using System.IO;

namespace ESCPOS_NET.Emitters
{
    public class EPSON
    {
        /// <summary>ESC @: resets the printer.</summary>
        public byte[] Initialize() => new byte[] { 0x1B, 0x40 };

        /// <summary>ESC = 1: selects the printer as the receiver of the data.</summary>
        public byte[] Enable() => new byte[] { 0x1B, 0x3D, 0x01 };

        /// <summary>
        /// The legacy GS v 0 raster (normal density when hiDPI, else quadruple), the form the only
        /// caller asks for (legacy, no maximum width, colour 1). A dot is black where the pixel is
        /// opaque and dark.
        /// </summary>
        public byte[] PrintImage(byte[] image, bool isHiDPI, bool isLegacy, int maxWidth = -1, int color = 1)
        {
            using (var imagem = Image.Load<Rgba32>(image))
            {
                int largura = imagem.Width, altura = imagem.Height, bytesPorLinha = (largura + 7) / 8;
                var raster = new byte[bytesPorLinha * altura];
                for (int y = 0; y < altura; y++)
                    for (int x = 0; x < largura; x++)
                    {
                        var p = imagem[x, y];
                        if (p.A > 127 && 0.299 * p.R + 0.587 * p.G + 0.114 * p.B < 128)
                            raster[y * bytesPorLinha + x / 8] |= (byte)(0x80 >> (x % 8));
                    }

                var saida = new MemoryStream();
                saida.Write(new byte[] { 0x1D, 0x76, 0x30, (byte)(isHiDPI ? 0 : 3), (byte)bytesPorLinha, (byte)(bytesPorLinha >> 8), (byte)altura, (byte)(altura >> 8) }, 0, 8);
                saida.Write(raster, 0, raster.Length);
                return saida.ToArray();
            }
        }
    }
}
