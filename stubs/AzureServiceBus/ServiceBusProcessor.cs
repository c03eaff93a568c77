// Stand-in for the Azure Service Bus processor (Azure.Messaging.ServiceBus.ServiceBusProcessor):
// reads the queue folder described in FilaLocal.cs, one message at a time, in name order.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Azure.Messaging.ServiceBus
{
    public class ServiceBusProcessorOptions
    {
        public bool AutoCompleteMessages { get; set; } = true;
        /// <summary>
        /// MaxConcurrentCalls is never read. Messages are always handled one at a time, whereas the
        /// library runs up to that many handlers at once.
        /// </summary>
        public int MaxConcurrentCalls { get; set; } = 1;
    }

    public class ServiceBusProcessor
    {
        private readonly string pasta;
        private readonly ServiceBusProcessorOptions opcoes;
        /// <summary>
        /// Delivery counts live only in this processor's memory, so a new processor or a restart
        /// counts from zero again, unlike the broker's DeliveryCount, which outlives any one
        /// processor.
        /// </summary>
        private readonly Dictionary<string, int> entregas = new Dictionary<string, int>();
        private CancellationTokenSource parada;
        private Task leitura;

        internal ServiceBusProcessor(string pasta, string fila, ServiceBusProcessorOptions opcoes)
        {
            this.pasta = pasta;
            this.opcoes = opcoes;
            EntityPath = fila;
        }

        public event Func<ProcessMessageEventArgs, Task> ProcessMessageAsync;
        public event Func<ProcessErrorEventArgs, Task> ProcessErrorAsync;

        public string EntityPath { get; }

        /// <summary>
        /// Messages left locked by an earlier run go back to the queue, then the folder is read
        /// every 200 ms until StopProcessingAsync.
        /// </summary>
        public Task StartProcessingAsync(CancellationToken cancellationToken = default)
        {
            if (ProcessMessageAsync == null || ProcessErrorAsync == null)
                throw new InvalidOperationException("ProcessMessageAsync e ProcessErrorAsync devem ser definidos antes de iniciar.");
            if (leitura != null)
                throw new InvalidOperationException("O processador já foi iniciado.");

            var bloqueadas = Path.Combine(pasta, FilaLocal.Bloqueadas);
            // Unlike the library, where a lock lapses after the queue's lock duration, a message
            // here stays locked until its handler returns; only a later start frees messages left
            // in .bloqueadas.
            if (Directory.Exists(bloqueadas))
                foreach (var arquivo in Directory.GetFiles(bloqueadas))
                    File.Move(arquivo, Path.Combine(pasta, Path.GetFileName(arquivo)));

            parada = new CancellationTokenSource();
            leitura = Task.Run(() => LerAsync(parada.Token));
            return Task.CompletedTask;
        }

        public async Task StopProcessingAsync(CancellationToken cancellationToken = default)
        {
            if (leitura == null)
                return;
            parada.Cancel();
            await leitura;
            leitura = null;
        }

        private async Task LerAsync(CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                var entregues = 0;
                if (Directory.Exists(pasta))
                {
                    var configuracao = FilaLocal.LerConfiguracao(pasta);
                    var ttl = configuracao.TryGetValue("DefaultMessageTimeToLive", out var t) ? TimeSpan.Parse(t) : TimeSpan.MaxValue;
                    var maximoEntregas = configuracao.TryGetValue("MaxDeliveryCount", out var m) ? int.Parse(m) : 10;

                    foreach (var arquivo in Directory.GetFiles(pasta).OrderBy(a => a, StringComparer.Ordinal))
                    {
                        var nome = Path.GetFileName(arquivo);
                        if (token.IsCancellationRequested || nome.StartsWith(".") || nome.EndsWith(".tmp"))
                            continue;
                        await EntregarAsync(arquivo, nome, ttl, maximoEntregas, token);
                        entregues++;
                    }
                }
                if (entregues == 0)
                {
                    try { await Task.Delay(200, token); }
                    catch (OperationCanceledException) { }
                }
            }
        }

        /// <summary>
        /// Peek-lock: the file moves to .bloqueadas while handled. Expired, it is dropped unread;
        /// completed, deleted; otherwise it goes back to the queue, or to .mortas after the
        /// queue's MaxDeliveryCount deliveries.
        /// </summary>
        private async Task EntregarAsync(string arquivo, string nome, TimeSpan ttl, int maximoEntregas, CancellationToken token)
        {
            var bloqueada = Path.Combine(pasta, FilaLocal.Bloqueadas, nome);
            var enfileirada = new DateTimeOffset(File.GetLastWriteTimeUtc(arquivo));
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(bloqueada));
                File.Move(arquivo, bloqueada);
            }
            catch (IOException)
            {
                return; // outro processador ficou com a mensagem
            }

            var mensagem = new ServiceBusReceivedMessage(File.ReadAllText(bloqueada), enfileirada, ttl);
            if (mensagem.ExpiresAt <= DateTimeOffset.UtcNow)
            {
                File.Delete(bloqueada);
                return;
            }

            var concluida = false;
            var args = new ProcessMessageEventArgs(mensagem, () => { if (!concluida) File.Delete(bloqueada); concluida = true; }, token);
            try
            {
                await ProcessMessageAsync(args);
                if (opcoes.AutoCompleteMessages)
                    await args.CompleteMessageAsync(mensagem);
            }
            catch (Exception ex)
            {
                await ProcessErrorAsync(new ProcessErrorEventArgs(ex));
            }

            if (concluida)
            {
                entregas.Remove(nome);
                return;
            }

            entregas[nome] = entregas.TryGetValue(nome, out var n) ? n + 1 : 1;
            var destino = entregas[nome] >= maximoEntregas ? Path.Combine(pasta, FilaLocal.Mortas, nome) : arquivo;
            Directory.CreateDirectory(Path.GetDirectoryName(destino));
            if (File.Exists(destino))
                File.Delete(destino);
            File.Move(bloqueada, destino);
            if (destino != arquivo)
                entregas.Remove(nome);
        }
    }
}
