/*
 * Runs as a hosted background service that reads JSON commands from an Azure Service Bus queue,
 * calls an HTTP endpoint through MIDClientService for each one, and records the response through
 * FiscalService. The constructor stores the run parameters and builds the admin and fiscal
 * clients. ExecuteAsync then makes sure the queue exists, starts a processor whose static handlers
 * read the shared static fields, and waits until the host's stopping token fires. StopAsync halts
 * the processor.
 */
namespace BELSAZO.Scarf.Application
{
    using global::System.Threading;
    using global::System.Threading.Tasks;
    using Azure.Messaging.ServiceBus;
    using Azure.Messaging.ServiceBus.Administration;
    using BELSAZO.Scarf.Application.AzureServiceBus;
    using BELSAZO.Scarf.Application.AzureTableStorage;
    using BELSAZO.Scarf.Application.IntegracaoMIDe;
    using BELSAZO.Scarf.DataContracts.Commands;
    using BELSAZO.Scarf.Infrastructure.Logging;
    using Microsoft.Extensions.Hosting;
    using Newtonsoft.Json;
    #nullable enable
    public class AzureBUSServiceWorker : BackgroundService
    {
        /// <summary>
        /// Static so the static message handlers can read the connection settings and the Producao
        /// flag; each constructed instance overwrites it.
        /// </summary>
        private static ParametrosExecucao _parametrosExecucao;
        private readonly ServiceBusAdministrationClient _clientAdm;
        private ServiceBusProcessor _processador;
        private static MIDClientService _midClientService = new MIDClientService();
        private static FiscalService _fiscalService;
        public AzureBUSServiceWorker(ParametrosExecucao parametrosExecucao)
          : base()
        {
            AzureBUSServiceWorker._parametrosExecucao = parametrosExecucao;
            this._clientAdm = new ServiceBusAdministrationClient(AzureBUSServiceWorker._parametrosExecucao.ConnectionString);
            AzureBUSServiceWorker._fiscalService = new FiscalService(AzureBUSServiceWorker._parametrosExecucao.urlApiFiscal);
        }
        public async Task CriarFilaAsync(string nomeFila)
        {
            // The queue is created only when missing; these options (10 deliveries before
            // dead-lettering, 1 GB, messages expiring after 12 seconds) leave an existing queue
            // unchanged.
            if (!await this._clientAdm.QueueExistsAsync(nomeFila, new CancellationToken()))
            {
                await this._clientAdm.CreateQueueAsync(new CreateQueueOptions(nomeFila)
                {
                    MaxDeliveryCount = 10,
                    EnablePartitioning = false,
                    MaxSizeInMegabytes = 1024L,
                    DefaultMessageTimeToLive = new global::System.TimeSpan(0, 0, 12)
                }, new CancellationToken());
            }
        }
        public async Task IniciarLeituraMensageriaAsync(CancellationToken stoppingToken)
        {
            await this.CriarFilaAsync(AzureBUSServiceWorker._parametrosExecucao.Queue);
            ServiceBusClient client = new ServiceBusClient(AzureBUSServiceWorker._parametrosExecucao.ConnectionString);
            try
            {
                // Messages are completed by hand at the end of ProcessarMensagemAsync, so one
                // whose handling throws is not completed and can be delivered again; up to four
                // messages run at once against the shared static services.
                ServiceBusProcessorOptions options = new ServiceBusProcessorOptions()
                {
                    AutoCompleteMessages = false,
                    MaxConcurrentCalls = 4
                };
                this._processador = client.CreateProcessor(AzureBUSServiceWorker._parametrosExecucao.Queue, options);
                this._processador.ProcessMessageAsync += AzureBUSServiceWorker.ProcessarMensagemAsync;
                this._processador.ProcessErrorAsync += AzureBUSServiceWorker.ProcessarErroAsync;
                SpeedTracer.Trace("Serviço INICIADO! Fila: {0}", new object[] { this._processador.EntityPath });
                await this._processador.StartProcessingAsync(new CancellationToken());
                // Waits until stoppingToken is cancelled, which throws TaskCanceledException; the
                // finally block then disposes the client the processor was created from.
                await Task.Delay(-1, stoppingToken);
            }
            finally
            {
                await client.DisposeAsync();
            }
        }
        /// <summary>
        /// Requires IniciarLeituraMensageriaAsync to have assigned _processador first.
        /// </summary>
        public async Task PararLeituraMensageriaAsync()
        {
            SpeedTracer.Trace("Serviço PARADO! Fila: {0}", new object[] { this._processador.EntityPath });
            await this._processador.StopProcessingAsync(new CancellationToken());
        }
        private static async Task ProcessarMensagemAsync(ProcessMessageEventArgs args)
        {
            ServiceBusReceivedMessage message = args.Message;
            string mensagem = message.Body.ToString();
            SpeedTracer.Trace("Mensagem Recebida: " + mensagem);
            MensagemServiceBusCommand comando = JsonConvert.DeserializeObject<MensagemServiceBusCommand>(mensagem);
            string resposta;
            // An empty payload selects a GET on comando.URL; anything else is serialized back to
            // JSON and POSTed to that URL.
            if (string.IsNullOrEmpty(comando.JSONMensagem.ToString()))
            {
                resposta = AzureBUSServiceWorker._midClientService.GetMID<string>(comando.URL);
            }
            else
            {
                resposta = AzureBUSServiceWorker._midClientService.PostMID<string>(JsonConvert.SerializeObject(comando.JSONMensagem), comando.URL);
            }

            SpeedTracer.Trace(string.Format("Resposta: {0}", resposta));
            // The response is stored against the request id with the Producao flag; the boolean
            // result is only logged and does not decide whether the message is completed.
            bool sucessoGravacao = AzureBUSServiceWorker._fiscalService.GravarDadosRetornoMIDe(resposta, comando.IdRequisicao,AzureBUSServiceWorker._parametrosExecucao.Producao);
            SpeedTracer.Trace(string.Format("SucessoGravacao: {0}", sucessoGravacao.ToString()));
            SpeedTracer.Trace("Mensagem Recebida: {0} - {1} - {2}", new object[3]
              {
                mensagem,
                message.TimeToLive,
                message.ExpiresAt
              });
            // Reached only when every step above returned without throwing.
            await args.CompleteMessageAsync(message, new CancellationToken());
        }
        /// <summary>
        /// Logs processor-level errors only; no message is settled here.
        /// </summary>
        private static Task ProcessarErroAsync(ProcessErrorEventArgs args)
        {
            SpeedTracer.Trace(string.Format("Erro: {0}", args.Exception.Message));
            return Task.CompletedTask;
        }
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            await this.IniciarLeituraMensageriaAsync(stoppingToken);
        }
        public override async Task StopAsync(CancellationToken stoppingToken)
        {
            await this.PararLeituraMensageriaAsync();
        }
    }
}
