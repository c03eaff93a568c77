/*
 * Carries the fields of a completed TEF payment as strings: NSU, authorization code, acquirer
 * CNPJ, brand code and receipt text.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class TefPagamentoRealizadoViewModel
    {
        public string NSU { get; set; }
        public string CodigoAutorizacao { get; set; }
        public string CNPJAdquirente { get; set; }
        public string CodigoBandeira { get; set; }
        public string TextoComprovante { get; set; }
    }
}
