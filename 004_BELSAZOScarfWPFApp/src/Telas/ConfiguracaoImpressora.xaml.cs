/*
 * Dialog for picking a company, saving the printer configuration and then starting the Azure
 * Service Bus reader through ConfiguracaoImpressoraViewModel, which it builds from the login data
 * and uses as its DataContext. A login that came from stored settings opens the screen read-only,
 * offering only the change option. Change deletes the stored configuration and reopens login for
 * the printer destination. SalvouDados and SelecionouEmpresa tell the caller the outcome after the
 * modal call returns.
 */
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.WPFApp.ViewModel;
using Microsoft.Win32;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace BELSAZO.Scarf.WPFApp.Telas
{
    public partial class ConfiguracaoImpressora : Window
    {
        private ConfiguracaoImpressoraViewModel _viewModel;

        /// <summary>
        /// Set only after a successful save; since closing always yields a true dialog result, this
        /// is how the caller knows something was stored.
        /// </summary>
        public bool SalvouDados { get; private set; }
        public bool SelecionouEmpresa { get; private set; }

        public ConfiguracaoImpressora(LoginViewModel dadosUsuario)
        {
            SalvouDados = false;
            SelecionouEmpresa = false;
            InitializeComponent();
            _viewModel = new ConfiguracaoImpressoraViewModel(dadosUsuario);
            this.DataContext = _viewModel;
            // Read-only mode: the view model is locked, the company list disabled, and the save
            // panel swapped for the change panel.
            if (dadosUsuario.AcessouComDadosCadastrados)
            {
                _viewModel.BloquearTela();
                listagemEmpresas.IsEnabled = false;
                panelGeralBotaoSalvar.Visibility = Visibility.Collapsed;
                panelAlterar.Visibility = Visibility.Visible;
            }
        }

        private async void BotaoSalvar_Click(object sender, RoutedEventArgs e)
        {
            SelecionarEmpresa();
            // Only the first result pair is used: a false Key means the save failed and Value
            // holds the message shown.
            var cadastroConfiguracao = _viewModel.GravarConfiguracaoImpressora().FirstOrDefault();
            if (!cadastroConfiguracao.Key)
            {
                MessageBox.Show(cadastroConfiguracao.Value, "Configuração", MessageBoxButton.OK);
            }
            else
            {
                // Marked before awaiting the reader start; the success message and Close run only
                // after that start completes.
                SalvouDados = true;
                await IniciarServicoLeituraAzureBus();
                MessageBox.Show(cadastroConfiguracao.Value, "Configuração", MessageBoxButton.OK);
                Close();
            }
        }

        private void SelecionarEmpresa()
        {
            var retorno = _viewModel.SelecionarEmpresa();
            // Three outcomes: no result is an error, a non-empty MensagemErro is a warning, and
            // anything else counts as selected and refreshes the bindings.
            if (retorno is null)
            {
                MessageBox.Show("Ocorreu um problema ao selecionar a empresa! \n \n Por favor, entre em contato com o suporte. ", "Acesso Usuário", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            else if (retorno != null && !string.IsNullOrEmpty(retorno.MensagemErro))
            {
                MessageBox.Show(retorno.MensagemErro, "Acesso Usuário", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            else
            {
                SelecionouEmpresa = true;
                _viewModel.AtualizarBindings();
            }
        }

        private void BotaoCancelar_Click(object sender, RoutedEventArgs e)
        {
            LimparSessaoEFechar(false);
        }

        private async Task IniciarServicoLeituraAzureBus()
        {
            panelGeralBotaoServico.Visibility = Visibility.Visible;
            await _viewModel.IniciarServicoLeituraAzureBus();
        }

        private void DesligarServicoLeituraAzureBus()
        {
            _viewModel.DesligarServicoLeituraAzureBus();
            panelGeralBotaoServico.Visibility = Visibility.Visible;
        }

        private void LimparSessaoEFechar(bool? abrirTelaLogin = false)
        {
            _viewModel.LimparDadosSelecionados();
            Close();
            // Only an explicit true reopens login, shown modally after this window has already
            // closed.
            if (abrirTelaLogin == true)
            {
                var loginUsuario = new LoginUsuario(Domain.Enums.DestinoLogin.ConfigurarImpressora);
                loginUsuario.ShowDialog();
            }
        }

        public new bool? ShowDialog()
        {
            return base.ShowDialog();
        }

        void Window_Closing(object sender, CancelEventArgs e)
        {
            // Every close, including cancel, makes ShowDialog return true.
            DialogResult = true;
        }

        private void Window_StateChanged(object sender, System.EventArgs e)
        {
            if (WindowState == WindowState.Maximized)
            {
                WindowStyle = WindowStyle.None;
                // Dropping the border while already maximized does not resize the window, so it is
                // minimized and maximized again to re-apply the size; the handler is detached
                // meanwhile so those two state changes do not re-enter it.
                StateChanged -= Window_StateChanged;
                WindowState = WindowState.Minimized;
                WindowState = WindowState.Maximized;
                Activate();
                StateChanged += Window_StateChanged;
            }
            else
            {
                WindowStyle = WindowStyle.SingleBorderWindow;
            }
        }

        private void botaoAlterar_Click(object sender, RoutedEventArgs e)
        {
            // With the stored configuration gone, the next printer menu action finds none and goes
            // straight to login.
            SQLiteHelper.DeleteConfiguracaoImpressora();
            LimparSessaoEFechar(true);
        }
    }
}
