/*
 * Holds a biometric string, a client id, a token and a CRM URL, with no checks.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class VerificaBiometriaViewModel
    {
        public string Biometria { get; set; }
        public int IdCliente { get; set; }
        public string Token { get; set; }
        public string UrlCrm { get; set; }
    }
}
