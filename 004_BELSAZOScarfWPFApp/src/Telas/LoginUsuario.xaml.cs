/*
 * Handles the login window. It checks that both fields are filled, asks the view model to
 * authenticate, and then checks the user's role: network supervisors are refused and only portal
 * supervisors get through. The result is passed to ConfiguracaoSAT or ConfiguracaoImpressora,
 * depending on the destination given to the constructor. The password is copied into the result,
 * and this window closes before the next one opens.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BELSAZO.Scarf.WPFApp.ViewModel;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Domain.Enums;

namespace BELSAZO.Scarf.WPFApp.Telas
{
    /// <summary>
    /// Lógica interna para LoginUsuario.xaml
    /// </summary>
    public partial class LoginUsuario : Window
    {
        #region Declarações
        private LoginUsuarioViewModel _viewModel = null;
        /// <summary>
        /// Only Local and Remoto open a window after login; any other value ends the click with
        /// nothing opened.
        /// </summary>
        public DestinoLogin _destino  { get; set; }
        #endregion

        /// <summary>
        /// ctor.
        /// </summary>
        public LoginUsuario(DestinoLogin Destino)
        {
            InitializeComponent();
            _viewModel = new LoginUsuarioViewModel();
            DataContext = _viewModel;
            _destino = Destino;
        }

        #region Métodos

        public void botaoOK_ClickAsync(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(login.Text))
            {
                MessageBox.Show("Login não informado!", "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return;
            }

            if (string.IsNullOrEmpty(senha.Password))
            {
                MessageBox.Show("Senha não informada!", "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return;
            }

            // On failure FazerLogin shows its own message and returns null, so the generic error
            // below appears as a second message.
            LoginViewModel usuarioEncontrado = _viewModel.FazerLogin(login.Text, senha.Password);
            if (usuarioEncontrado == null || usuarioEncontrado.Usuario == null)
            {
                MessageBox.Show("Erro ao efetuar o login! \n \n  Verifique o usuário e senha", "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return;
            }

            // Checked before SupervisorPortal, so a user who holds both roles is still refused.
            if (usuarioEncontrado.Usuario.SupervisorRede)
            {
                MessageBox.Show("Não é possível acessar com usuário Supervisor de Rede! \n \n Por favor, entre em com o usuário específico do portal.", "Acesso Negado", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return;
            }

            if (!usuarioEncontrado.Usuario.SupervisorPortal)
            {
                MessageBox.Show("Para acessar as configurações é necessário utilizar um usuário Supervisor!", "Acesso Negado", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return;
            }

            if (usuarioEncontrado != null && !string.IsNullOrEmpty(usuarioEncontrado.MensagemErro))
            {
                MessageBox.Show(usuarioEncontrado.MensagemErro, "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return;
            }

            // Forces the configuration window to open in its selection layout rather than the
            // stored-data layout.
            usuarioEncontrado.AcessouComDadosCadastrados = false;
            if(_destino == DestinoLogin.Local)
            {
                AbrirTelaConfiguracaoSAT(usuarioEncontrado);
            }
            else if(_destino == DestinoLogin.Remoto)
            {
                AbrirTelaConfiguracaoImpressora(usuarioEncontrado);
            }
        }

        private void AbrirTelaConfiguracaoSAT(LoginViewModel dadosUsuario)
        {
            // The password is copied before the box is cleared. FazerLogin stored this same object
            // in SessaoSistema.Credenciais, so the password is visible there too. This window
            // closes first, then the SAT window opens modally.
            dadosUsuario.Senha = senha.Password;
            senha.Clear();
            login.Clear();
            this.Close();

            ConfiguracaoSAT configuracaoSAT = new ConfiguracaoSAT(dadosUsuario);
            configuracaoSAT.ShowDialog();
        }
        private void AbrirTelaConfiguracaoImpressora(LoginViewModel dadosUsuario)
        {
            // Same order as AbrirTelaConfiguracaoSAT, but it opens the printer configuration
            // window.
            dadosUsuario.Senha = senha.Password;
            senha.Clear();
            login.Clear();
            this.Close();

            ConfiguracaoImpressora configuracaoImpressora = new ConfiguracaoImpressora(dadosUsuario);
            configuracaoImpressora.ShowDialog();
        }

        #endregion

        #region Comportamento Caixa de Diálogo

        private void BotaoMinimizar_Click(object sender, RoutedEventArgs e)
        {
            WindowState = System.Windows.WindowState.Minimized;
        }

        private void BotaoRestaurar_Click(object sender, RoutedEventArgs e)
        {
            WindowState = System.Windows.WindowState.Normal;
        }

        private void BotaoFechar_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Runs on every close, so ShowDialog returns true whether the user logged in or closed
            // the window.
            DialogResult = true;
        }

        private void Window_StateChanged(object sender, EventArgs e)
        {
            // Maximizing removes the border. The handler is detached during the
            // minimize-then-maximize pass so it does not re-enter itself. Other states restore the
            // border.
            if (WindowState == System.Windows.WindowState.Maximized)
            {
                WindowStyle = WindowStyle.None;
                StateChanged -= Window_StateChanged;
                WindowState = System.Windows.WindowState.Minimized;
                WindowState = System.Windows.WindowState.Maximized;
                Activate();
                StateChanged += Window_StateChanged;
            }
            else
            {
                WindowStyle = WindowStyle.SingleBorderWindow;
            }
        }
        #endregion
    }
}
