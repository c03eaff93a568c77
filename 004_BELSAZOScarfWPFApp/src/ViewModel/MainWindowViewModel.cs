/*
 * Main window view model exposing menu commands: close after confirmation, open the about and help
 * addresses and the trace folder, and open the SAT or printer configuration screens. Each command
 * is created on first read and cached, wrapping an action in CommandHandler with an availability
 * flag fixed at true. The configuration actions check SQLite for stored settings: with none they
 * route to login for that destination, otherwise they open the screen directly with a
 * LoginViewModel marked as coming from stored data. Two further methods start the SAT and printer
 * Service Bus readers without any window.
 */
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.WPFApp.Telas;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    public class MainWindowViewModel
    {
        private ICommand _closeCommand;
        /// <summary>
        /// Set once in the constructor and copied into each CommandHandler, so changing it later
        /// has no effect on existing commands.
        /// </summary>
        private bool _canExecute;
        private ICommand _aboutCommand;
        private ICommand _helpCommand;
        private ICommand _consultarLogsCommand;
        private ICommand _configuracaoSATVFCommand;
        private ICommand _configuracaoImpressoraCommand;

        public MainWindowViewModel()
        {
            _canExecute = true;
        }

        public ICommand CloseCommand
        {
            get
            {
                // Builds the handler on first access; later reads return the same instance.
                return _closeCommand ?? (_closeCommand = new CommandHandler(() => CloseAction(), _canExecute));
            }
        }

        public void CloseAction()
        {
            // No is the default result, so dismissing without choosing keeps the app open.
            var confirmationResult = MessageBox.Show("Deseja fechar o Beltaro Scarf?", "Confirmação", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, MessageBoxOptions.DefaultDesktopOnly);
            if (confirmationResult == MessageBoxResult.Yes)
            {
                CloseApplication();
            }
        }

        public void CloseApplication()
        {
            // Ends the process at once with the current exit code.
            System.Environment.Exit(Environment.ExitCode);
        }

        public ICommand AboutCommand
        {
            get
            {
                return _aboutCommand ?? (_aboutCommand = new CommandHandler(() => AboutAction(), _canExecute));
            }
        }

        public void AboutAction()
        {
            OpenBrowser(AppConfig.Instance.URLAbout);
        }

        public ICommand HelpCommand
        {
            get
            {
                return _helpCommand ?? (_helpCommand = new CommandHandler(() => HelpAction(), _canExecute));
            }
        }

        public void HelpAction()
        {
            OpenBrowser(AppConfig.Instance.URLHelp);
        }

        private void OpenBrowser(string url)
        {
            System.Diagnostics.Process.Start(url);
        }

        public ICommand ConsultarLogsCommand
        {
            get
            {
                return _consultarLogsCommand ?? (_consultarLogsCommand = new CommandHandler(() => ConsultarLogsAction(), _canExecute));
            }
        }

        public void ConsultarLogsAction()
        {
            // A null or empty trace folder opens nothing; otherwise the folder path is handed to
            // Process.Start.
            if (!String.IsNullOrEmpty(SpeedTracer.TraceFolder))
            {
                Process.Start(SpeedTracer.TraceFolder);
            }
        }

        public ICommand ConfiguracaoSATVFCommand
        {
            get
            {
                return _configuracaoSATVFCommand ?? (_configuracaoSATVFCommand = new CommandHandler(() => ConfiguracaoSATVFAction(), _canExecute));
            }
        }

        public void ConfiguracaoSATVFAction()
        {
            var viewModel = AutenticarComUltimoLogin();
            // A null view model means no stored SAT settings; that or an error message sends the
            // user to login with the SAT destination.
            if (viewModel is null || !String.IsNullOrEmpty(viewModel.MensagemErro))
            {
                new LoginUsuario(Domain.Enums.DestinoLogin.ConfigurarSatvfa).ShowDialog();
            }
            else
            {
                viewModel.AcessouComDadosCadastrados = true;
                new ConfiguracaoSAT(viewModel).ShowDialog();
            }
        }

        public ICommand ConfiguracaoImpressoraCommand
        {
            get
            {
                return _configuracaoImpressoraCommand ?? (_configuracaoImpressoraCommand = new CommandHandler(() => ConfiguracaoImpressoraAction(), _canExecute));
            }
        }

        public void ConfiguracaoImpressoraAction()
        {
            // Null when no printer configuration is stored, which the check below also tests by
            // reading SQLite again; the view model is only used in the non-null branch.
            var viewModel = AutenticarComUltimoLoginImpressora();

            if (SQLiteHelper.GetConfiguracaoImpressora() is null)
            {
                SpeedTracer.Trace("Config nula, entrando na Tela de Login do usuário.");
                new LoginUsuario(Domain.Enums.DestinoLogin.ConfigurarImpressora).ShowDialog();
            }
            else
            {
                // This flag makes ConfiguracaoImpressora open locked, showing only the change
                // option.
                viewModel.AcessouComDadosCadastrados = true;
                new ConfiguracaoImpressora(viewModel).ShowDialog();
            }
        }

        public LoginViewModel AutenticarComUltimoLogin()
        {
            var configuracaoSAT = SQLiteHelper.GetConfiguracaoSat();
            if (configuracaoSAT is null)
            {
                return null;
            }
            else
            {
                // The returned view model is new and empty; the stored record only decides null
                // versus non-null and nothing from it is copied in.
                return new LoginViewModel();
            }
        }

        public LoginViewModel AutenticarComUltimoLoginImpressora()
        {
            var configuracaoImpressora = SQLiteHelper.GetConfiguracaoImpressora();
            if (configuracaoImpressora is null)
            {
                SpeedTracer.Trace("(AutenticarComUltimoLoginImpressora) - Configuração Impressora nula.");
                return null;
            }
            else
            {
                return new LoginViewModel();
            }
        }

        public async Task IniciarFilaAzureServiceBusSAT()
        {
            // The flag mirrors a stored-data session so the reader starts without login or a
            // window.
            var viewModel = new ConfiguracaoSATViewModel(new LoginViewModel() 
            { 
                AcessouComDadosCadastrados = true 
            });
            await viewModel.IniciarServicoLeituraAzureBus();
        }

        public async Task IniciarFilaAzureServiceBusImpressora()
        {
            var viewModel = new ConfiguracaoImpressoraViewModel(new LoginViewModel() 
            { 
                AcessouComDadosCadastrados = true 
            });
            await viewModel.IniciarServicoLeituraAzureBus();
        }
    }

    public class CommandHandler : ICommand
    {
        private Action _action;
        private bool _canExecute;

        public CommandHandler(Action action, bool canExecute)
        {
            _action = action;
            _canExecute = canExecute;
        }

        /// <summary>
        /// Returns the flag given at construction; the parameter is ignored here and in Execute.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            return _canExecute;
        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            _action();
        }
    }
}
