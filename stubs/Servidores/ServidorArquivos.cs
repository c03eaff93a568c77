// Stand-in for the blob storage the agent downloads images and logos from (print-queue images,
// thermal PCX logos): GET arquivos/<path> serves the file PastaDados/arquivos/<path>.
using System;
using System.IO;

namespace Servidores
{
    public partial class ServidorSubstituto
    {
        public string PastaArquivos => Pasta("arquivos");

        [Rota("GET", "arquivos/{*caminho}")]
        private Resposta BaixarArquivo(Requisicao requisicao)
        {
            string caminho = requisicao.Valores["caminho"];
            string arquivo = Path.GetFullPath(Path.Combine(PastaArquivos, caminho));

            if (caminho.Contains("..") || !File.Exists(arquivo))
                return Resposta.Json(new { erro = "Arquivo não encontrado: " + caminho }, 404);

            string tipo;
            switch (Path.GetExtension(arquivo).ToLowerInvariant())
            {
                case ".png": tipo = "image/png"; break;
                case ".jpg":
                case ".jpeg": tipo = "image/jpeg"; break;
                case ".bmp": tipo = "image/bmp"; break;
                default: tipo = "application/octet-stream"; break;
            }
            return Resposta.Bytes(File.ReadAllBytes(arquivo), tipo);
        }
    }
}
