/*
 * Runs AzureBUSServiceWorker and AzureBUSServiceWorkerImpressao in a generic Host against the
 * file-based bus of the shared Substitutos fixture. Each test picks a random queue name and writes
 * a message file into that queue's folder. It then polls with Substitutos.Esperar for the effect
 * on the far side: the SAT test reads the record the fiscal API logged, and the print test reads
 * the documents a named printer received. A message counts as finished once its file is gone from
 * both the queue folder and .bloqueadas. Each host is stopped in finally, so a failed assertion
 * does not leave a worker polling.
 */
using BELSAZO.Scarf.Application;
using BELSAZO.Scarf.Application.AzureServiceBus;
using BELSAZO.Scarf.Helpers;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Newtonsoft.Json.Linq;
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.PixelFormats;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    /// <summary>
    /// The two queue workers, hosted as the program hosts them, on the Service Bus stand-in.
    /// </summary>
    [Collection("Substitutos")]
    public class FilasServiceBusTests
    {
        /// <summary>
        /// Injected by xUnit for the "Substitutos" collection. It supplies Servidor with its
        /// address, its SAT request log and the folder it serves files from.
        /// </summary>
        private readonly Substitutos substitutos;

        public FilasServiceBusTests(Substitutos substitutos)
        {
            this.substitutos = substitutos;
        }

        /// <summary>
        /// As ConfiguracaoSATViewModel: a Host with the ParametrosExecucao instance and the worker.
        /// </summary>
        private static IHost Hospedar<TWorker>(ParametrosExecucao parametros) where TWorker : class, IHostedService
        {
            // An instance ServiceDescriptor registers this exact ParametrosExecucao as a
            // singleton, so the worker reads the test's queue, connection and API URL.
            var host = Host.CreateDefaultBuilder().ConfigureServices((contexto, services) =>
            {
                services.Add(new ServiceDescriptor(instance: parametros, serviceType: typeof(ParametrosExecucao)));
                services.AddHostedService<TWorker>();
            }).Build();
            // StartAsync is awaited synchronously so the worker is running before any message is
            // written.
            host.StartAsync().Wait();
            return host;
        }

        private static ParametrosExecucao Parametros(string fila, string urlApiFiscal)
        {
            // ConnectionString is the decrypted development bus URL from AppConfig. Producao false
            // comes back as the "producao" field of the SAT record.
            return new ParametrosExecucao()
            {
                Queue = fila,
                ConnectionString = CriptDecript.Decrypt(AppConfig.Instance.URLServiceBusDev),
                urlApiFiscal = urlApiFiscal,
                Producao = false
            };
        }

        /// <summary>Drops a message file into the queue folder of the stand-in bus.</summary>
        private static string Enfileirar(ParametrosExecucao parametros, string corpo)
        {
            var raiz = Environment.GetEnvironmentVariable("STUB_SERVICEBUS_DIR");
            var pasta = Path.Combine(string.IsNullOrEmpty(raiz) ? Path.Combine(Path.GetTempPath(), "servicebus") : raiz, "127.0.0.1", parametros.Queue);
            Directory.CreateDirectory(pasta);
            var arquivo = Path.Combine(pasta, Guid.NewGuid().ToString("N") + ".json");
            // The body is written to a .tmp file and then renamed. This way a .json file only
            // appears once complete, and a worker never reads half a body.
            File.WriteAllText(arquivo + ".tmp", corpo);
            File.Move(arquivo + ".tmp", arquivo);
            return arquivo;
        }

        /// <summary>Completed: neither waiting in the queue nor locked (.bloqueadas) while handled.</summary>
        private static string Concluida(string mensagem)
        {
            // While a worker handles a message, the file sits under .bloqueadas with the same
            // name. This returns null while either copy exists and "concluída" once both are gone,
            // and that non-null value is what Esperar waits for.
            var bloqueada = Path.Combine(Path.GetDirectoryName(mensagem), ".bloqueadas", Path.GetFileName(mensagem));
            return File.Exists(mensagem) || File.Exists(bloqueada) ? null : "concluída";
        }

        // An empty JSONMensagem is relayed to MID-e as a GET (nothing sent), any other as a POST of it,
        // which the MID-e stand-in returns compressed in XmlCompactado.
        [Theory]
        [InlineData("\"\"", null)]
        [InlineData("{\"chNFe\":\"35191111222333000181590000000010000000010000\",\"xml\":\"<CFe/>\"}", "35191111222333000181590000000010000000010000")]
        public void Mensagem_da_fila_SAT_vai_ao_MIDe_e_volta_a_API_fiscal(string jsonMensagem, string chave)
        {
            // One random id serves both as IdRequisicao and in the queue name. This ties the
            // record in the shared log to this run and keeps queues from different runs apart.
            var id = new Random().Next(1000000, 9999999);
            var parametros = Parametros("11222333000181_" + id, substitutos.Servidor.Endereco);
            var host = Hospedar<AzureBUSServiceWorker>(parametros);
            try
            {
                // jsonMensagem is spliced in raw. "\"\"" becomes a JSON empty string, and the
                // second case embeds a whole object.
                var mensagem = Enfileirar(parametros, "{\"URL\":\"api/CFe/Autorizar\",\"IdRequisicao\":" + id + ",\"JSONMensagem\":" + jsonMensagem + "}");

                // Each line of the request log is a JSON object. The record with this idRequisicao
                // is picked, and the result stays null until the log file exists.
                var registro = Substitutos.Esperar(() => File.Exists(substitutos.Servidor.ArquivoRequisicoesSat)
                    ? File.ReadAllLines(substitutos.Servidor.ArquivoRequisicoesSat).Select(JObject.Parse).FirstOrDefault(r => (int)r["idRequisicao"] == id) : null);

                Assert.NotNull(registro);
                Assert.False((bool)registro["producao"]);
                // The relayed response is stored as a JSON string in "mensagem", so it is parsed a
                // second time here.
                var resposta = JObject.Parse((string)registro["mensagem"]);
                Assert.Equal("100", (string)resposta["cStat"]);
                if (chave == null)
                    Assert.Null((string)resposta["XmlCompactado"]);
                else
                {
                    Assert.Equal(chave, (string)resposta["chNFe"]);
                    // XmlCompactado is Base64 of gzip data. Decompressing it and comparing with
                    // DeepEquals shows the posted object arrived unchanged.
                    using (var gzip = new GZipStream(new MemoryStream(Convert.FromBase64String((string)resposta["XmlCompactado"])), CompressionMode.Decompress))
                    using (var leitor = new StreamReader(gzip))
                        Assert.True(JToken.DeepEquals(JToken.Parse(jsonMensagem), JToken.Parse(leitor.ReadToEnd())));
                }
                Assert.NotNull(Substitutos.Esperar(() => Concluida(mensagem)));
            }
            finally
            {
                host.StopAsync().Wait();
            }
        }

        // The image is scaled to 600 dots; up to 1500 rows it prints whole, else in ceil(h / 1500)
        // slices whose last one reaches the bottom; only the last document feeds and cuts.
        [Theory]
        [InlineData(300, 200, new[] { 400 })]
        [InlineData(1200, 6200, new[] { 1033, 1033, 1034 })]
        public void Imagem_da_fila_de_impressao_sai_na_impressora_em_fatias(int largura, int altura, int[] fatias)
        {
            // The image is filled with black and saved in the server's file folder, so the worker
            // downloads it from Endereco + "arquivos/".
            var nome = "fila" + largura + "x" + altura + ".png";
            using (var imagem = new Image<Rgba32>(largura, altura, new Rgba32(0, 0, 0)))
                imagem.SaveAsPng(Path.Combine(substitutos.Servidor.PastaArquivos, nome));
            // The printer configuration names the queue CNPJ + "_impressora"
            var parametros = Parametros("11222333" + new Random().Next(100000, 999999) + "_impressora", null);
            var host = Hospedar<AzureBUSServiceWorkerImpressao>(parametros);
            try
            {
                var documentos = Substitutos.Impressos("FilaImpressao", () =>
                {
                    var mensagem = Enfileirar(parametros, "{\"Impressora\":\"FilaImpressao\",\"UrlImagem\":\"" + substitutos.Servidor.Endereco + "arquivos/" + nome + "\"}");
                    Assert.NotNull(Substitutos.Esperar(() => Concluida(mensagem), 60));
                });

                // Bytes 11 and 12 are the little-endian row count of GS v 0. For example, 300x200
                // scaled to 600 wide gives 400 rows. 1200x6200 gives 3100 rows, which exceeds
                // 1500, so it needs ceil(3100/1500) = 3 slices of 1033, 1033 and 1034, with the
                // remainder in the last.
                Assert.Equal(fatias, documentos.Select(d => d[11] | d[12] << 8).ToArray());
                for (int i = 0; i < documentos.Length; i++)
                {
                    var d = documentos[i];
                    // ESC @, ESC = 1, GS v 0 with 75 bytes (600 dots) a row, all black
                    Assert.Equal(new byte[] { 0x1B, 0x40, 0x1B, 0x3D, 0x01, 0x1D, 0x76, 0x30, 0x00, 75, 0 }, d.Take(11));
                    // End of the raster: the 13 header bytes plus 75 bytes for each row of this
                    // slice.
                    int fim = 13 + 75 * fatias[i];
                    Assert.All(d.Skip(13).Take(75 * fatias[i]), b => Assert.Equal(0xFF, b));
                    // Only the last document ends with five line feeds and ESC m; earlier slices
                    // stop right after their raster.
                    Assert.Equal(i == documentos.Length - 1 ? "\n\n\n\n\n\x1Bm" : "", Encoding.ASCII.GetString(d, fim, d.Length - fim));
                }
            }
            finally
            {
                host.StopAsync().Wait();
            }
        }
    }
}
