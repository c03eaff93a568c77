using BELSAZO.Scarf.DataContracts.ViewModels;

namespace BELSAZO.Scarf.WPFApp.Helpers
{
    /// <summary>
    /// Dados da sessão do usuário logado no portal.
    /// </summary>
    public static class SessaoSistema
    {
        public static LoginViewModel Credenciais { get; set; }
    }
}
