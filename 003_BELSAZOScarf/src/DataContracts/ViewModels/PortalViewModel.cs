/*
 * Portal record whose constructor starts Empresas as an empty list, so companies can be added
 * without a null check.
 */
using System.Collections.Generic;

namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class PortalViewModel
    {
        public int Id { get; set; }
        public string Nome { get; set; }
        public List<EmpresaViewModel> Empresas { get; set; }
        public byte? IdClassificacao { get; set; }

        public PortalViewModel()
        {
            Empresas = new List<EmpresaViewModel>();
        }
    }
}
