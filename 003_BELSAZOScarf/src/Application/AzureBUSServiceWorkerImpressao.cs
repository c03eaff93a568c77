/*
 * Runs as a hosted background service that reads print requests from an Azure Service Bus queue,
 * downloads the referenced image, scales it to the printer width and sends it to a named printer
 * through ImpressaoNaoFiscalService. ExecuteAsync creates the queue if missing, starts a processor
 * with manual completion and four concurrent calls, and waits on the stopping token. Each message
 * goes through download, load and resize, then either one print call or one call per horizontal
 * slice. The message is completed only after all of those calls return.
 */
namespace BELSAZO.Scarf.Application
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.IO;
    using global::System.Linq;
    using global::System.Net.Http;
    using global::System.Threading;
    using global::System.Threading.Tasks;
    using Azure.Messaging.ServiceBus;
    using Azure.Messaging.ServiceBus.Administration;
    using BELSAZO.Scarf.Application.AzureServiceBus;
    using BELSAZO.Scarf.DataContracts.Commands;
    using BELSAZO.Scarf.Infrastructure.Logging;
    using BELSAZO.Scarf.ViewModels.Erp;
    using Microsoft.Extensions.Hosting;
    using Newtonsoft.Json;
    using SixLabors.ImageSharp;
    using SixLabors.ImageSharp.Formats;
    using SixLabors.ImageSharp.Formats.Png;
    using SixLabors.ImageSharp.PixelFormats;
    using SixLabors.ImageSharp.Processing;
    #nullable enable
    public class AzureBUSServiceWorkerImpressao : BackgroundService
    {
        /// <summary>
        /// Tallest image, in pixels after resizing, sent in a single print call; taller images are
        /// split into slices of roughly this height.
        /// </summary>
        private static int _alturaMaxima = 1500;
        /// <summary>
        /// Target width in pixels; every image is scaled to it before printing and slices are
        /// cropped to it.
        /// </summary>
        private static int _larguraImpressora = 600;
        private readonly ParametrosExecucao _parametrosExecucao;
        private readonly ServiceBusAdministrationClient _clientAdm;
        private ServiceBusProcessor _processador;
        public AzureBUSServiceWorkerImpressao(ParametrosExecucao parametrosExecucao)
          : base()
        {
            this._parametrosExecucao = parametrosExecucao;
            this._clientAdm = new ServiceBusAdministrationClient(this._parametrosExecucao.ConnectionString);
        }
        public async Task CriarFilaAsync(string nomeFila)
        {
            if (!await this._clientAdm.QueueExistsAsync(nomeFila, new CancellationToken()))
            {
                CreateQueueOptions options = new CreateQueueOptions(nomeFila)
                {
                    MaxDeliveryCount = 10,
                    EnablePartitioning = false,
                    MaxSizeInMegabytes = 1024L,
                    DefaultMessageTimeToLive = new TimeSpan(0, 0, 12)
                };
                await this._clientAdm.CreateQueueAsync(options, new CancellationToken());
            }
        }
        public async Task IniciarLeituraMensageriaAsync(CancellationToken stoppingToken)
        {
            await this.CriarFilaAsync(this._parametrosExecucao.Queue);
            ServiceBusClient client = new ServiceBusClient(this._parametrosExecucao.ConnectionString);
            try
            {
                ServiceBusProcessorOptions options = new ServiceBusProcessorOptions()
                {
                    AutoCompleteMessages = false,
                    MaxConcurrentCalls = 4
                };
                this._processador = client.CreateProcessor(this._parametrosExecucao.Queue, options);
                this._processador.ProcessMessageAsync += AzureBUSServiceWorkerImpressao.ProcessarMensagemAsync;
                this._processador.ProcessErrorAsync += AzureBUSServiceWorkerImpressao.ProcessarErroAsync;
                SpeedTracer.Trace("Serviço INICIADO! Fila: {0}", new object[1]
                {
          this._processador.EntityPath
                });
                await this._processador.StartProcessingAsync(new CancellationToken());
                // Waits until stoppingToken is cancelled; the cancellation throws, so the finally
                // block disposes the client.
                await Task.Delay(-1, stoppingToken);
                await this._processador.StopProcessingAsync(new CancellationToken());
            }
            finally
            {
                await client.DisposeAsync();
            }
        }
        public async Task PararLeituraMensageriaAsync()
        {
            SpeedTracer.Trace("Serviço PARADO! Fila: {0}", new object[1]
            {
        this._processador.EntityPath
            });
            await this._processador.StopProcessingAsync(new CancellationToken());
        }
        private static async Task ProcessarMensagemAsync(ProcessMessageEventArgs args)
        {
            SpeedTracer.Trace("Mensagem Recebida: {0} - {1} - {2}", new object[3]
            {
        args.Message.Body.ToString(),
        args.Message.TimeToLive,
        args.Message.ExpiresAt
            });
            // The body supplies UrlImagem, the image to download, and Impressora, the printer name
            // passed to every print call.
            MensagemServiceBusImpressaoCommand mensagemImpressao = JsonConvert.DeserializeObject<MensagemServiceBusImpressaoCommand>(args.Message.Body.ToString());
            byte[] imageBytes = await AzureBUSServiceWorkerImpressao.GetImageAsByteArrayUrl(mensagemImpressao.UrlImagem);
            // Download and decode happen before the try, so if either fails there is nothing to
            // dispose and the message is not completed.
            Image<Rgba32> imagem = Image.Load<Rgba32>(imageBytes);
            try
            {
                AzureBUSServiceWorkerImpressao.RedimensionarImagem(imagem);
                // Example: a 1200x4000 image scales to 600x2000; 2000 exceeds 1500, so it takes
                // the slicing branch with ceil(2000/1500) = 2 slices.
                if (imagem.Height <= AzureBUSServiceWorkerImpressao._alturaMaxima)
                {
                    AzureBUSServiceWorkerImpressao.ImprimirImagem(AzureBUSServiceWorkerImpressao.ImageToBase64(imagem), mensagemImpressao.Impressora);
                    await args.CompleteMessageAsync(args.Message, new CancellationToken());
                }
                else
                {
                    int numeroDeFatias = (int)Math.Ceiling((double)imagem.Height / AzureBUSServiceWorkerImpressao._alturaMaxima);
                    // ToList runs the lazy slicer to the end, encoding every slice before the
                    // first print call.
                    List<string> fatias = AzureBUSServiceWorkerImpressao.FatiarImagem(imagem, numeroDeFatias).ToList<string>();
                    for (int index = 0; index < fatias.Count<string>(); ++index)
                    {
                        string base64 = fatias[index];
                        // FinalizarImpressao is true only for the last slice; earlier slices pass
                        // false.
                        bool ultimaImpressao = index == fatias.Count<string>() - 1;
                        AzureBUSServiceWorkerImpressao.ImprimirImagem(base64, mensagemImpressao.Impressora, ultimaImpressao);
                    }
                    await args.CompleteMessageAsync(args.Message, new CancellationToken());
                }
            }
            finally
            {
                if (imagem != null)
                    imagem.Dispose();
            }
        }
        /// <summary>
        /// Builds a fresh ImpressaoNaoFiscalService for each call; ultimaImpressao defaults to
        /// true, so the single-image path finishes the job in one call.
        /// </summary>
        private static void ImprimirImagem(
          string base64,
          string nomeImpressora,
          bool ultimaImpressao = true)
        {
            ImpressaoNaoFiscalService naoFiscalService = new ImpressaoNaoFiscalService();
            ImpressaoNaoFiscalImagemViewModel impressao = new ImpressaoNaoFiscalImagemViewModel();
            impressao.Base64Image = base64;
            impressao.NomeImpressora = nomeImpressora;
            impressao.FinalizarImpressao = ultimaImpressao;
            naoFiscalService.ImprimirImagem(impressao);
        }
        private static void RedimensionarImagem(Image<Rgba32> imagem)
        {
            // The scale keeps the aspect ratio: a width of 1200 gives 0.5, so a height of 4000
            // becomes 2000; narrower images are enlarged. The cast to int truncates the new
            // height.
            float escala = (float)AzureBUSServiceWorkerImpressao._larguraImpressora / imagem.Width;
            int novaAltura = (int)(imagem.Height * escala);
            imagem.Mutate(ctx => ctx.Resize(AzureBUSServiceWorkerImpressao._larguraImpressora, novaAltura));
        }
        private static IEnumerable<string> FatiarImagem(
          Image<Rgba32> imagem,
          int numeroDeFatias)
        {
            // Integer division; the last slice takes the leftover rows. Example: height 3001 gives
            // 3 slices of 1000, 1000 and 1001 rows starting at 0, 1000 and 2000.
            int alturaFatia = imagem.Height / numeroDeFatias;
            int topoFatia = 0;
            for (int i = 0; i < numeroDeFatias; ++i)
            {
                // Each slice crops its own clone of the full image, leaving the source untouched
                // for the next slice; the clone is disposed when the caller asks for the next item
                // or stops iterating.
                using (Image<Rgba32> parteImagem = imagem.Clone())
                {
                    parteImagem.Mutate(ctx => ctx.Crop(new SixLabors.ImageSharp.Rectangle(0, topoFatia, AzureBUSServiceWorkerImpressao._larguraImpressora, i == numeroDeFatias - 1 ? imagem.Height - topoFatia : alturaFatia)));
                    topoFatia += alturaFatia;
                    yield return AzureBUSServiceWorkerImpressao.ImageToBase64(parteImagem);
                }
            }
        }
        private static string ImageToBase64(Image<Rgba32> image)
        {
            using (MemoryStream memoryStream = new MemoryStream())
            {
                // Encodes as PNG whatever the downloaded format was, then returns the bytes as
                // Base64 text.
                image.Save(memoryStream, new PngEncoder());
                return Convert.ToBase64String(memoryStream.ToArray());
            }
        }
        private static async Task<byte[]> GetImageAsByteArrayUrl(string url)
        {
            // A new HttpClient per download, disposed once the bytes arrive; GetByteArrayAsync
            // throws on a non-success status, which leaves the message uncompleted.
            using (HttpClient client = new HttpClient())
                return await client.GetByteArrayAsync(url);
        }
        private static Task ProcessarErroAsync(ProcessErrorEventArgs args)
        {
            // Logs only when an exception is present; no message is settled here.
            if (args.Exception != null)
                SpeedTracer.Trace("Erro ao imprimir: " + args.Exception.Message);
            return Task.CompletedTask;
        }
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            await this.IniciarLeituraMensageriaAsync(stoppingToken);
        }
        /// <summary>
        /// Stops the processor only; the token passed in is not used.
        /// </summary>
        public override async Task StopAsync(CancellationToken stoppingToken)
        {
            await this.PararLeituraMensageriaAsync();
        }
    }
}
