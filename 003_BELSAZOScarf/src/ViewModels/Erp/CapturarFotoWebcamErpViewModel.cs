/*
 * Carries the URL for saving a photo, a Guid auth token and a client id.
 */
using System;

namespace BELSAZO.Scarf.ViewModels.Erp
{
    public class CapturarFotoWebcamErpViewModel
    {
        public string UrlWebserviceSalvarFoto { get; set; }
        public Guid TokenAutenticacao { get; set; }
        public int IdCliente { get; set; }
    }
}
