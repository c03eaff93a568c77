// Stand-in for QrCode.Net (Gma.QrCodeNet.Encoding.Windows.Render, not served): the renderer members
// TefService calls, drawing the matrix with System.Drawing.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Gma.QrCodeNet.Encoding.Windows.Render
{
    public enum QuietZoneModules { Zero = 0, Two = 2, Four = 4 }

    public class FixedModuleSize
    {
        public FixedModuleSize(int moduleSize, QuietZoneModules quietZoneModules)
        {
            ModuleSize = moduleSize;
            QuietZoneModules = quietZoneModules;
        }

        public int ModuleSize { get; }
        public QuietZoneModules QuietZoneModules { get; }
    }

    public class GraphicsRenderer
    {
        private readonly FixedModuleSize tamanho;
        private readonly Brush escuro, claro;

        public GraphicsRenderer(FixedModuleSize fixedModuleSize, Brush darkBrush, Brush lightBrush)
        {
            tamanho = fixedModuleSize;
            escuro = darkBrush;
            claro = lightBrush;
        }

        /// <summary>ModuleSize pixels per module, with the quiet zone around the symbol.</summary>
        public void WriteToStream(BitMatrix matrix, ImageFormat imageFormat, Stream stream)
        {
            int modulo = tamanho.ModuleSize, margem = (int)tamanho.QuietZoneModules;
            int lado = (matrix.Width + 2 * margem) * modulo;
            using (var imagem = new Bitmap(lado, lado))
            {
                using (var g = Graphics.FromImage(imagem))
                {
                    g.FillRectangle(claro, 0, 0, lado, lado);
                    for (int y = 0; y < matrix.Width; y++)
                        for (int x = 0; x < matrix.Width; x++)
                            if (matrix[x, y])
                                g.FillRectangle(escuro, (x + margem) * modulo, (y + margem) * modulo, modulo, modulo);
                }
                imagem.Save(stream, imageFormat);
            }
        }
    }
}
