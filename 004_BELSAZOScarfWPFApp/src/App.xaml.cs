using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using BELSAZO.Scarf.Application;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.Infrastructure.Api;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.WPFApp.Telas;
using BELSAZO.Scarf.WPFApp.ViewModel;
using SelraBex.BLL.QuasaZo;
using Forms = System.Windows.Forms;

namespace BELSAZO.Scarf.WPFApp
{
    /// <summary>
    /// Programa de bandeja: prepara a base SQLite, o trace, o TEF, a tela da WebCam e o serviço de
    /// requisições do ERP, reinicia as filas gravadas e mostra o ícone com o menu da
    /// MainWindowViewModel. Só termina pelo comando Fechar (Environment.Exit), que para o que foi
    /// iniciado aqui.
    /// </summary>
    public partial class App : System.Windows.Application
    {
        private readonly MainWindowViewModel _mainWindowViewModel = new MainWindowViewModel();
        private Forms.NotifyIcon _iconeBandeja;

        protected override async void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            AppDomain.CurrentDomain.ProcessExit += (s, a) => PararServicos();

            SQLiteHelper.MontarAmbiente();
            SpeedTracer.Trace("Iniciando o Beltaro Scarf. Logs em {0}", SpeedTracer.TraceFolder);
            CriarIconeBandeja();

            // A tela da WebCam abre na thread da interface, pedida por WebCamService de outra thread.
            NotificadorUI.Instance.AbrirTelaWebCam = () => Dispatcher.BeginInvoke(new Action(() => new WebCam().Show()));
            NotificadorUI.Instance.ExibirBalao = (texto, icone) => Dispatcher.BeginInvoke(new Action(() =>
                _iconeBandeja.ShowBalloonTip(5000, "Beltaro Scarf", texto, icone == IconeBalloon.Info ? Forms.ToolTipIcon.Info
                    : icone == IconeBalloon.Erro ? Forms.ToolTipIcon.Error : icone == IconeBalloon.Alerta ? Forms.ToolTipIcon.Warning : Forms.ToolTipIcon.None)));

            Executar("início do TEF", () => { NotificadorUI.Instance.QuasaZo = new QuasaZo(); new TefService().InstanciarTef(); });
            Executar("início das requisições do ERP", ServidorRequisicoesErp.Iniciar);
            // Fora da thread da interface, para os serviços não dependerem dela (nem ao parar).
            await ExecutarAsync("início da fila SAT", () => Task.Run(_mainWindowViewModel.IniciarFilaAzureServiceBusSAT));
            await ExecutarAsync("início da fila de impressão", () => Task.Run(_mainWindowViewModel.IniciarFilaAzureServiceBusImpressora));
        }

        private void CriarIconeBandeja()
        {
            var menu = new Forms.ContextMenuStrip();
            menu.Items.Add("Configuração SAT", null, (s, a) => _mainWindowViewModel.ConfiguracaoSATVFCommand.Execute(null));
            menu.Items.Add("Configuração Impressora", null, (s, a) => _mainWindowViewModel.ConfiguracaoImpressoraCommand.Execute(null));
            menu.Items.Add("Consultar Logs", null, (s, a) => _mainWindowViewModel.ConsultarLogsCommand.Execute(null));
            menu.Items.Add("Ajuda", null, (s, a) => _mainWindowViewModel.HelpCommand.Execute(null));
            menu.Items.Add("Sobre", null, (s, a) => _mainWindowViewModel.AboutCommand.Execute(null));
            menu.Items.Add("Fechar", null, (s, a) => _mainWindowViewModel.CloseCommand.Execute(null));

            _iconeBandeja = new Forms.NotifyIcon
            {
                Icon = System.Drawing.SystemIcons.Application,
                Text = "Beltaro Scarf",
                ContextMenuStrip = menu,
                Visible = true
            };
        }

        private static void Executar(string etapa, Action iniciar)
        {
            try { iniciar(); }
            catch (Exception ex) { Falha(etapa, ex); }
        }

        private static async Task ExecutarAsync(string etapa, Func<Task> iniciar)
        {
            try { await iniciar(); }
            catch (Exception ex) { Falha(etapa, ex); }
        }

        private static void Falha(string etapa, Exception ex)
        {
            SpeedTracer.Trace("Falha em {0}: {1}", etapa, ex);
            NotificadorUI.Instance.ExibirBalao?.Invoke("Falha em " + etapa + ": " + ex.Message, IconeBalloon.Erro);
        }

        /// <summary>
        /// Para as filas (sem mudar o estado gravado), o serviço do ERP e tira o ícone da bandeja.
        /// </summary>
        private void PararServicos()
        {
            Executar("parada das filas", () => Task.WaitAll(new[] { ConfiguracaoSATViewModel.host, ConfiguracaoImpressoraViewModel.host }.Where(h => h != null).Select(h => h.StopAsync()).ToArray(), 2000));
            Executar("parada das requisições do ERP", ServidorRequisicoesErp.Parar);
            _iconeBandeja?.Dispose();
        }
    }
}
