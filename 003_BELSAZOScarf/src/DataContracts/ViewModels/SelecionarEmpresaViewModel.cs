/*
 * Carries a JWT string, a sequence of product-URL pairs and an error message, none with defaults.
 */
using System.Collections.Generic;

namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class SelecionarEmpresaViewModel
    {
        public string TokenJWT { get; set; }
        public IEnumerable<ProdutoUrlViewModel> Produtos { get; set; } 
        public string MensagemErro { get; set; }
    }
}
