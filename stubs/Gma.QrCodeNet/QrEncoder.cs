// Stand-in for QrCode.Net (Gma.QrCodeNet.Encoding, not served): the encoder members TefService
// calls, handing the encoding on to the served QRCoder.
using QRCoder;

namespace Gma.QrCodeNet.Encoding
{
    public enum ErrorCorrectionLevel { L, M, Q, H }

    /// <summary>The QR symbol's modules without quiet zone; true is a dark module.</summary>
    public class BitMatrix
    {
        private readonly bool[,] modulos;

        public BitMatrix(bool[,] modulos) { this.modulos = modulos; }

        public int Width => modulos.GetLength(0);

        public bool this[int x, int y] => modulos[x, y];
    }

    public class QrCode
    {
        public BitMatrix Matrix { get; internal set; }
    }

    public class QrEncoder
    {
        private readonly ErrorCorrectionLevel nivel;

        public QrEncoder(ErrorCorrectionLevel nivel) { this.nivel = nivel; }

        public QrCode Encode(string content)
        {
            using (var gerador = new QRCodeGenerator())
            using (var dados = gerador.CreateQrCode(content, (QRCodeGenerator.ECCLevel)System.Enum.Parse(typeof(QRCodeGenerator.ECCLevel), nivel.ToString())))
            {
                // QRCoder keeps a quiet zone of 4 modules on each side.
                const int margem = 4;
                int tamanho = dados.ModuleMatrix.Count - 2 * margem;
                var modulos = new bool[tamanho, tamanho];
                for (int y = 0; y < tamanho; y++)
                    for (int x = 0; x < tamanho; x++)
                        modulos[x, y] = dados.ModuleMatrix[y + margem][x + margem];
                return new QrCode { Matrix = new BitMatrix(modulos) };
            }
        }
    }
}
