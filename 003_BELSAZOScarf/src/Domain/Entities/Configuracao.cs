/*
 * Configuration record: series, CNPJ, company id and name, fiscal API URL, and flags for login
 * state, running service and production Service Bus.
 */
namespace BELSAZO.Scarf.Domain.Entities
{
    public class Configuracao
    {
        public int IdConfiguracao { get; set; }
        public string Serie { get; set; }
        public string CNPJ { get; set; }
        public bool Logado { get; set; }
        public bool ServicoExecutando { get; set; }
        public int IdEmpresa { get; set; }
        public string NomeEmpresa { get; set; }
        public bool ServiceBusProducao { get; set; }
        public string UrlFiscalApi { get; set; }
    }
}
