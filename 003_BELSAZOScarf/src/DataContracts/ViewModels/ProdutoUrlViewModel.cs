/*
 * Pairs a product name string with a URL string.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class ProdutoUrlViewModel
    {
        public string Produto { get; set; }
        public string Url { get; set; }
    }
}
