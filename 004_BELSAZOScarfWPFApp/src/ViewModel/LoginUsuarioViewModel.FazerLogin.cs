/*
 * Authenticates through the shared ServicoPortalBeltaro instance. Any failure shows a message box
 * and returns null. Only a clean result is stored as the session credentials and returned.
 */
using BELSAZO.Scarf.DataContracts.Serializacao;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Domain.Enums;
using BELSAZO.Scarf.WPFApp.Enum;
using BELSAZO.Scarf.WPFApp.Helpers;
using BELSAZO.Scarf.WPFApp.Telas;
using BELSAZO.Scarf.WPFApp.WCF;
using System.Windows;


namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    public partial class LoginUsuarioViewModel : BaseViewModel, IBaseViewModel
    {
        #region Métodos

        /// <summary>
        /// Verifica a senha e login e retorna os dados do usuário.
        /// </summary>
        /// <param name="login">login de acesso</param>
        /// <param name="senha">senha de acesso</param>
        /// <returns>Usuário.</returns>
        public LoginViewModel FazerLogin(string login, string senha)
        {
            var retorno = ServicoPortalBeltaro.Instancia.FazerLogin(login, senha);

            // The service's Erro flag is checked as well as the result, so a non-null result still
            // fails when Erro is true.
            if (ServicoPortalBeltaro.Instancia.Erro == true ||  retorno == null)
            {
                MessageBox.Show("Ocorreu um problema ao tentar realizar o login! \n \n Por favor, entre em contato com o suporte. ", "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return null;
            }

            if (retorno != null && !string.IsNullOrEmpty(retorno.MensagemErro))
            {
                MessageBox.Show(retorno.MensagemErro, "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return null;
            }

            // Only successful logins reach this line. A failed attempt leaves any earlier
            // Credenciais unchanged.
            SessaoSistema.Credenciais = retorno;
            return retorno;
        }
        #endregion
    }
}
