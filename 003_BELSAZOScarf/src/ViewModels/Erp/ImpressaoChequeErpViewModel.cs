/*
 * Cheque print request with lowercase fields, every value including amount and date held as a
 * string, plus an integer printer type id.
 */
namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class ImpressaoChequeErpViewModel
    {
        public string porta { get; set; }
        public string banco { get; set; }
        public string favorecido { get; set; }
        public string valor { get; set; }
        public string data { get; set; }
        public string cidade { get; set; }
        public int id_tipo_impressora { get; set; }
    }
}
