/*
 * Printer record keyed by IdImpressora, with the same company, CNPJ, Service Bus and fiscal API
 * fields as Configuracao.
 */
namespace BELSAZO.Scarf.Domain.Entities
{
    public class Impressora
    {
        public int IdImpressora { get; set; }
        public string CNPJ { get; set; }
        public int IdEmpresa { get; set; }
        public string NomeEmpresa { get; set; }
        public bool ServiceBusProducao { get; set; }
        public string UrlFiscalApi { get; set; }
    }
}
