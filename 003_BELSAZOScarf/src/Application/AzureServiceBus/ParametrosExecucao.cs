/*
 * Carries a connection string, a queue name, a fiscal API base URL and a production flag, with no
 * logic.
 */
using System.Collections.Generic;

namespace BELSAZO.Scarf.Application.AzureServiceBus
{
    public class ParametrosExecucao
    {
        public string ConnectionString { get; set; }
        public string Queue { get; set; }
        public string urlApiFiscal { get; set; }
        public bool Producao { get; set; }
    }
}
