// Stand-in for the Azure Service Bus administration client (Azure.Messaging.ServiceBus.Administration):
// queue exists / create, on the queue folders described in FilaLocal.cs.
using Azure.Messaging.ServiceBus;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Azure.Messaging.ServiceBus.Administration
{
    public class CreateQueueOptions
    {
        public CreateQueueOptions(string name) { Name = name; }

        public string Name { get; }
        public int MaxDeliveryCount { get; set; } = 10;
        public bool EnablePartitioning { get; set; }
        public long MaxSizeInMegabytes { get; set; } = 1024;
        public TimeSpan DefaultMessageTimeToLive { get; set; } = TimeSpan.MaxValue;
    }

    public class ServiceBusAdministrationClient
    {
        private readonly string connectionString;

        public ServiceBusAdministrationClient(string connectionString)
        {
            FilaLocal.Pasta(connectionString, "");
            this.connectionString = connectionString;
        }

        public Task<bool> QueueExistsAsync(string name, CancellationToken cancellationToken = default)
        {
            return Task.FromResult(Directory.Exists(FilaLocal.Pasta(connectionString, name)));
        }

        /// <summary>
        /// Unlike the library's client, which fails when the queue already exists, this stub
        /// overwrites the .fila settings of an existing queue, ignores the token and returns a
        /// plain Task rather than the created queue's properties.
        /// </summary>
        public Task CreateQueueAsync(CreateQueueOptions options, CancellationToken cancellationToken = default)
        {
            var pasta = FilaLocal.Pasta(connectionString, options.Name);
            Directory.CreateDirectory(pasta);
            File.WriteAllLines(Path.Combine(pasta, FilaLocal.Configuracao), new[]
            {
                "MaxDeliveryCount=" + options.MaxDeliveryCount,
                "DefaultMessageTimeToLive=" + options.DefaultMessageTimeToLive,
                "MaxSizeInMegabytes=" + options.MaxSizeInMegabytes,
                "EnablePartitioning=" + options.EnablePartitioning
            });
            return Task.CompletedTask;
        }
    }
}
