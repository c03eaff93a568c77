// Stand-in for the Azure Service Bus client (Azure.Messaging.ServiceBus; no Service Bus can be had
// here). Each queue is a folder on this machine:
//   <STUB_SERVICEBUS_DIR or <temp>/servicebus>/<host of the connection string's Endpoint>/<queue>
// A message is a file dropped into that folder (its text is the body; *.tmp and names starting
// with "." are skipped, so write elsewhere or as .tmp and rename). While handled it waits in
// .bloqueadas/; completed, it is removed; after MaxDeliveryCount failed deliveries it goes to
// .mortas/ (dead letters). Queue settings are kept in the file .fila.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Azure.Messaging.ServiceBus
{
    internal static class FilaLocal
    {
        internal const string Bloqueadas = ".bloqueadas", Mortas = ".mortas", Configuracao = ".fila";

        /// <summary>Folder of a queue, from the Endpoint (sb://host/) of the connection string.</summary>
        internal static string Pasta(string connectionString, string fila)
        {
            var endpoint = (connectionString ?? "").Split(';')
                .Select(parte => parte.Split(new[] { '=' }, 2))
                .Where(par => par.Length == 2 && par[0].Trim().Equals("Endpoint", StringComparison.OrdinalIgnoreCase))
                .Select(par => par[1].Trim()).FirstOrDefault();

            if (string.IsNullOrEmpty(endpoint))
                throw new FormatException("A connection string não tem Endpoint.");

            var raiz = Environment.GetEnvironmentVariable("STUB_SERVICEBUS_DIR");
            if (string.IsNullOrEmpty(raiz))
                raiz = Path.Combine(Path.GetTempPath(), "servicebus");

            return Path.Combine(raiz, new Uri(endpoint).Host, fila);
        }

        internal static Dictionary<string, string> LerConfiguracao(string pasta)
        {
            var arquivo = Path.Combine(pasta, Configuracao);
            if (!File.Exists(arquivo))
                return new Dictionary<string, string>();

            return File.ReadAllLines(arquivo).Select(l => l.Split(new[] { '=' }, 2)).Where(p => p.Length == 2)
                .ToDictionary(p => p[0], p => p[1]);
        }
    }
}
