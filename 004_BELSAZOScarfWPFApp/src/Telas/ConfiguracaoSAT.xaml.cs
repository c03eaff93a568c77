/*
 * Runs the SAT configuration screen opened after login. The user picks a company, then a series,
 * saves, and then starts or stops the service through ConfiguracaoSATViewModel. The screen's state
 * lives in two flags and in the caption text of botaoOK and botaoReautenticar. Each handler
 * compares those captions with the label constants to choose its action, so every layout change
 * must also set the captions. Every way out goes through LimparSessaoEFechar, which clears the
 * view model's selection and can reopen the login window.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BELSAZO.Scarf.WPFApp.Enum;
using BELSAZO.Scarf.WPFApp.ViewModel;
using BELSAZO.Scarf.DataContracts.ViewModels;
using System.Threading.Tasks;
using BELSAZO.Scarf.Domain.Entities;

namespace BELSAZO.Scarf.WPFApp.Telas
{
    /// <summary>
    /// Lógica interna para ConfiguracaoSAT.xaml
    /// </summary>
    public partial class ConfiguracaoSAT : Window
    {
        #region Declarações
        /// <summary>
        /// Set to true only after GravarConfiguracao reports success. Together with
        /// SelecionouEmpresa it picks the branch taken in AlterarDisposicaoBotoes.
        /// </summary>
        public bool SalvouDados { get; private set; }
        public bool SelecionouEmpresa { get; private set; }
        private ConfiguracaoSATViewModel _viewModel = null;
        /// <summary>
        /// These captions also act as state. BotaoOK_Click saves only while botaoOK shows
        /// LabelSalvar. BotaoFechar_Click and IniciarServico read botaoReautenticar's caption to
        /// choose between cancel, start and stop.
        /// </summary>
        public const string LabelIniciarServico = "INICIAR SERVIÇO";
        public const string LabelPararServico = "PARAR SERVIÇO";
        public const string LabelAlterar = "ALTERAR";
        public const string LabelSalvar = "SALVAR";
        public const string LabelCancelar= "CANCELAR";
    #endregion

        /// <summary>
        /// Chooses between a read-only layout for stored data and a fresh selection layout, based
        /// on AcessouComDadosCadastrados. LoginUsuario sets that flag to false before opening this
        /// window, so that path takes the selection layout.
        /// </summary>
        public ConfiguracaoSAT(LoginViewModel dadosUsuario)
        {
            SalvouDados = false;
            SelecionouEmpresa = false;
            InitializeComponent();
            _viewModel = new ConfiguracaoSATViewModel(dadosUsuario);
            DataContext = _viewModel;
            if (dadosUsuario.AcessouComDadosCadastrados)
            {
                // This must run before the caption of botaoReautenticar is chosen below, because it
                // sets lblServicoExecutando visible only when the stored configuration says the
                // service is running.
                AlterarComboboxParaLabel();
                panelGeralSerie.Visibility = Visibility.Visible;
                panelGeralBotaoSalvar.Visibility = Visibility.Visible;
                listagemEmpresas.IsEnabled = false;
                listagemSeries.IsEnabled = false;
                panelGeralBotoes.Visibility = Visibility.Hidden;
                panelGeralBotaoServico.Visibility = Visibility.Visible;
                botaoReautenticar.Content = lblServicoExecutando.Visibility == Visibility.Visible ? LabelPararServico : LabelIniciarServico;
                // With the caption ALTERAR, BotaoOK_Click takes its else branch: it clears the
                // selection, closes this window and opens the login window, instead of editing in
                // place.
                botaoOK.Content = LabelAlterar;
            }
            else
            {
                // Series and save controls stay hidden until SelecionarEmpresa_Click succeeds and
                // AlterarDisposicaoBotoes shows them.
                panelGeralSerie.Visibility = Visibility.Hidden;
                panelGeralBotaoSalvar.Visibility = Visibility.Hidden;
                panelGeralBotaoServico.Visibility = Visibility.Hidden;
                lblEmpresaSelecionada.Visibility = Visibility.Hidden;
                lblSerieSelecionada.Visibility = Visibility.Hidden;
                botaoReautenticar.Content = LabelIniciarServico;
            }
            _viewModel.AtualizarBindings();
        }

        #region Métodos
        private async void BotaoOK_Click(object sender, RoutedEventArgs e)
        {
            if (botaoOK.Content.ToString() == LabelSalvar)
            {
                // Only the first entry of the result is read. A false Key stops here, and Value is
                // shown as the error text.
                var retorno = _viewModel.GravarConfiguracao().FirstOrDefault();
                if (!retorno.Key)
                {
                    MessageBox.Show(retorno.Value, "Configuração", MessageBoxButton.OK);
                    return;
                }

                // The flag must be set before AlterarDisposicaoBotoes so that it takes the saved
                // branch (captions ALTERAR and INICIAR SERVIÇO). AlterarComboboxParaLabel then
                // runs after it and can switch botaoReautenticar to PARAR SERVIÇO if the stored
                // configuration says the service is running.
                SalvouDados = true;
                AlterarDisposicaoBotoes();
                AlterarComboboxParaLabel();

                // The confirmation defaults to No. When accepted, the service start is awaited
                // before the save message on the next line appears.
                if (MessageBox.Show("Deseja iniciar o serviço?", "Confirmação", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, MessageBoxOptions.DefaultDesktopOnly) == MessageBoxResult.Yes)
                {                 
                    await IniciarServicoLeituraAzureBus();
                }

                MessageBox.Show(retorno.Value, "Configuração", MessageBoxButton.OK);                
            }
            else
            {
                LimparSessaoEFechar(true);
            }
        }

        private void SelecionarEmpresa_Click(object sender, RoutedEventArgs e)
        {
            // A null result and a non-empty MensagemErro each stop here with a message and leave
            // SelecionouEmpresa false, so the layout stays as it was.
            var retorno = _viewModel.SelecionarEmpresa();
            if(retorno == null)
            {
                MessageBox.Show("Ocorreu um problema ao selecionar a empresa! \n \n Por favor, entre em contato com o suporte. ", "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return;
            }

            if (retorno != null && !string.IsNullOrEmpty(retorno.MensagemErro))
            {
                MessageBox.Show(retorno.MensagemErro, "Acesso Usuário", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return;
            }

            SelecionouEmpresa = true;
            AlterarDisposicaoBotoes();
            _viewModel.AtualizarBindings();
        }

        /// <summary>
        /// Altera a disposição dos botões conforme estado da tela.
        /// </summary>
        private void AlterarDisposicaoBotoes()
        {
            // There are three layouts. Company chosen but not saved shows the series step. Saved
            // shows the read-only view with the service panel. Neither flag set shows the initial
            // selection with both lists enabled.
            if (SelecionouEmpresa && !SalvouDados)
            {
                panelGeralSerie.Visibility = Visibility.Visible;
                panelGeralBotaoSalvar.Visibility = Visibility.Visible;
                panelGeralBotoes.Visibility = Visibility.Hidden;
                panelGeralBotaoServico.Visibility = Visibility.Hidden;
                // While botaoReautenticar shows CANCELAR, BotaoFechar_Click closes and reopens
                // login instead of starting or stopping the service.
                botaoReautenticar.Content = LabelCancelar;
                listagemEmpresas.IsEnabled = false;
            }
            else if (SalvouDados)
            {
                listagemEmpresas.IsEnabled = false;
                listagemSeries.IsEnabled = false;
                botaoOK.Content =  LabelAlterar;
                panelGeralBotoes.Visibility = Visibility.Hidden;
                panelGeralBotaoServico.Visibility = Visibility.Visible;
                botaoReautenticar.Content = LabelIniciarServico;
            }
            else
            {
                  listagemEmpresas.IsEnabled = true;
                  listagemSeries.IsEnabled = true;
                  botaoOK.Content = LabelSalvar;
                  panelGeralBotoes.Visibility = Visibility.Visible;
                  panelGeralBotaoServico.Visibility = Visibility.Visible;
            }
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            // Closes without opening the login window again.
            LimparSessaoEFechar(false);
        }

        private async void BotaoFechar_Click(object sender, RoutedEventArgs e)
        {
            // The same button either cancels or toggles the service, depending on which caption it
            // currently shows.
            if(botaoReautenticar.Content.ToString() == LabelCancelar)
            {
                LimparSessaoEFechar(true);
            }
            else
            {
                await IniciarServico();
            }            
        }

        /// <summary>
        /// Does the same as BotaoFechar_Click when its caption is not CANCELAR.
        /// </summary>
        private async Task BotaoServico_Click(object sender, RoutedEventArgs e)
        {
            await IniciarServico();
        }

        private async Task IniciarServico()
        {
            string operacao;
            // Only the exact caption PARAR SERVIÇO leads to stopping; any other caption means
            // start. Example: with the caption PARAR SERVIÇO, operacao is "parar", the prompt
            // reads "Deseja parar o serviço?", and Yes calls DesligarServicoLeituraAzureBus.
            if (botaoReautenticar.Content.ToString() == LabelPararServico)
            {
                operacao = "parar";
            }
            else
            {
                operacao = "iniciar";
            }

            if (MessageBox.Show($"Deseja {operacao} o serviço?", "Confirmação", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, MessageBoxOptions.DefaultDesktopOnly) == MessageBoxResult.Yes)
            {
                switch (operacao)
                {
                    case "iniciar": await IniciarServicoLeituraAzureBus(); break;
                    case "parar": DesligarServicoLeituraAzureBus(); break;
                }
            }
        }

        private async Task IniciarServicoLeituraAzureBus()
        {
            panelGeralBotaoServico.Visibility = Visibility.Visible;
            // If this awaited call throws, the label and caption below are not updated. On success
            // the caption becomes PARAR SERVIÇO, so the next click stops the service.
            await _viewModel.IniciarServicoLeituraAzureBus();
            lblServicoExecutando.Content = "Serviço em execução";
            lblServicoExecutando.Visibility = Visibility.Visible;
            botaoReautenticar.Content = LabelPararServico;
        }

        private void DesligarServicoLeituraAzureBus()
        {
            // Stopping is synchronous. The running label is hidden and the caption goes back to
            // INICIAR SERVIÇO, so the next click starts the service again.
            _viewModel.DesligarServicoLeituraAzureBus();
            panelGeralBotaoServico.Visibility = Visibility.Visible;
            lblServicoExecutando.Content = "Serviço em execução";
            lblServicoExecutando.Visibility = Visibility.Hidden;
            botaoReautenticar.Content = LabelIniciarServico;
        }

        private void LimparSessaoEFechar(bool? abrirTelaLogin = false)
        {
            // The selection is cleared and this window closed before the optional login window is
            // shown modally. A successful local login there builds a new ConfiguracaoSAT.
            _viewModel.LimparDadosSelecionados();
            Close();
            if (abrirTelaLogin.Value)
            {
                LoginUsuario login = new LoginUsuario(BELSAZO.Scarf.Domain.Enums.DestinoLogin.Local);
                login.ShowDialog();
            }
        }

        /// <summary>
        /// Altera os campos combobox da tela, para label e a visualizaçao da configuração selecionada, depois de carregada a variavel de dados basicos.
        /// </summary>
        public void AlterarComboboxParaLabel()
        {
            // When there is no stored configuration, nothing on screen changes.
            Configuracao configuracao = _viewModel.ObterConfiguracao();
            if (configuracao != null)
            {
                listagemEmpresas.Visibility = Visibility.Hidden;
                listagemSeries.Visibility = Visibility.Hidden;
                lblEmpresaSelecionada.Visibility = Visibility.Visible;
                lblSerieSelecionada.Visibility = Visibility.Visible;
                // Hidden first so that the running label shows only when ServicoExecutando is
                // true.
                lblServicoExecutando.Visibility = Visibility.Hidden;
                // Example: IdEmpresa 12 and NomeEmpresa "Loja" give "12 - Loja".
                lblEmpresaSelecionada.Content = configuracao.IdEmpresa + " - " + configuracao.NomeEmpresa;
                lblSerieSelecionada.Content = configuracao.Serie;
                if (configuracao.ServicoExecutando)
                {
                    lblServicoExecutando.Content = "Serviço em execução";
                    lblServicoExecutando.Visibility = Visibility.Visible;
                    botaoReautenticar.Content = LabelPararServico;
                }
            }
        }
        #endregion

        #region Comportamento Caixa de Diálogo
        /// <summary>
        /// Hides Window.ShowDialog with a member that only forwards to the base method.
        /// </summary>
        public new bool? ShowDialog() => base.ShowDialog();

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Runs on every close, so ShowDialog returns true whichever button closed the window.
            DialogResult = true;
        }

        private void Window_StateChanged(object sender, EventArgs e)
        {
            // Maximizing removes the border. The handler is detached during the
            // minimize-then-maximize pass so those two state changes do not call this method
            // again. Any other state restores the single border.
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
