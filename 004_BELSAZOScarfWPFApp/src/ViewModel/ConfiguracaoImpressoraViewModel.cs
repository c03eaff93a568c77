/*
 * Backs the printer configuration screen and the reader of the printer queue. The company list
 * comes from the login data passed to the constructor. SelecionarEmpresa confirms the chosen
 * company with the portal and keeps the answer, and GravarConfiguracaoImpressora needs that answer
 * before it writes the printer row to SQLite. IniciarServicoLeituraAzureBus later reads that row
 * and starts a generic host running the printing worker, keeping it in the static host field that
 * App.PararServicos also stops on exit. Selection changes reach the screen through
 * AtualizarBindings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using BELSAZO.Scarf.Application;
using BELSAZO.Scarf.Application.AzureServiceBus;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Domain.Entities;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.WPFApp.Enum;
using BELSAZO.Scarf.WPFApp.WCF;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    /// <summary>
    /// Empresa da impressora (tabela impressora) e o serviço que lê a fila de imagens a imprimir.
    /// </summary>
    public class ConfiguracaoImpressoraViewModel : INotifyPropertyChanged
    {
        private EmpresaViewModel _empresaSelecionada;
        private ObservableCollection<EmpresaViewModel> _listagemEmpresa;

        /// <summary>
        /// Como em ConfiguracaoSATViewModel, o host é único e cada início troca a referência.
        /// </summary>
        public static IHost host;

        public event PropertyChangedEventHandler PropertyChanged;

        private LoginViewModel DadosUsuario { get; set; }
        private SelecionarEmpresaViewModel DadosSelecionarEmpresa { get; set; }
        /// <summary>
        /// Every assignment raises change notices for both bound properties, so replacing
        /// _listagemEmpresa and then setting this property also refreshes the list on screen.
        /// </summary>
        public EmpresaViewModel EmpresaSelecionada
        {
            get { return _empresaSelecionada; }
            set { _empresaSelecionada = value; AtualizarBindings(); }
        }
        public ObservableCollection<EmpresaViewModel> ListagemEmpresa { get { return _listagemEmpresa; } }

        public ConfiguracaoImpressoraViewModel(LoginViewModel dadosUsuario)
        {
            DadosUsuario = dadosUsuario;

            // As empresas vêm dos portais do login; com dados cadastrados a lista fica vazia até
            // BloquearTela mostrar a empresa gravada.
            var empresas = (DadosUsuario.Portais ?? Enumerable.Empty<PortalViewModel>())
                .SelectMany(p => p.Empresas.Select(e => new EmpresaViewModel { Id = e.Id, Nome = e.Nome, CNPJ = e.CNPJ, IdPortal = p.Id, NomePortal = p.Nome, IdClassificacao = p.IdClassificacao }));
            _listagemEmpresa = new ObservableCollection<EmpresaViewModel>(empresas);
            // A company is preselected only when there is exactly one; with none or several, the
            // user must choose.
            if (_listagemEmpresa.Count == 1) EmpresaSelecionada = _listagemEmpresa[0];
        }

        /// <summary>
        /// Mostra a empresa gravada, somente para leitura.
        /// </summary>
        public void BloquearTela()
        {
            Impressora impressora = SQLiteHelper.GetConfiguracaoImpressora();
            // Without a saved row, the list built from the login stays as it is.
            if (impressora == null) return;

            // The single entry carries only Id, Nome and CNPJ; the portal fields stay unset
            // because the row does not hold them.
            _listagemEmpresa = new ObservableCollection<EmpresaViewModel>(new[] { new EmpresaViewModel { Id = impressora.IdEmpresa, Nome = impressora.NomeEmpresa, CNPJ = impressora.CNPJ } });
            EmpresaSelecionada = _listagemEmpresa[0];
        }

        public SelecionarEmpresaViewModel SelecionarEmpresa()
        {
            // Returns the error without calling the portal and leaves DadosSelecionarEmpresa as it
            // was.
            if (EmpresaSelecionada == null)
                return new SelecionarEmpresaViewModel { MensagemErro = "Empresa não informada" };

            // Kept for GravarConfiguracaoImpressora, which refuses to save unless this answer
            // exists and has no error message.
            DadosSelecionarEmpresa = ServicoPortalBeltaro.Instancia.SelecionarEmpresa(DadosUsuario.TokenTemporario, EmpresaSelecionada.Id);
            return DadosSelecionarEmpresa;
        }

        /// <summary>
        /// The result holds one entry: key true with a success message, or key false with the
        /// reason.
        /// </summary>
        public Dictionary<bool, string> GravarConfiguracaoImpressora()
        {
            Dictionary<bool, string> result = new Dictionary<bool, string>();

            if (EmpresaSelecionada == null || DadosSelecionarEmpresa == null || !string.IsNullOrEmpty(DadosSelecionarEmpresa.MensagemErro))
            {
                result.Add(false, "Empresa não selecionada");
                return result;
            }

            // UrlFiscalApi comes from the product entry with the matching name, and First throws
            // if the portal returned none. ServiceBusProducao is true only for the Cliente
            // classification.
            Impressora impressora = new Impressora()
            {
                CNPJ = EmpresaSelecionada.CNPJ,
                IdEmpresa = EmpresaSelecionada.Id,
                NomeEmpresa = EmpresaSelecionada.Nome,
                UrlFiscalApi = DadosSelecionarEmpresa.Produtos.First(p => p.Produto == "BELSAZO.Fiscal.WebApi").Url.ToString(),
                ServiceBusProducao = EmpresaSelecionada.IdClassificacao == (int)TipoClassificacaoPortalEnum.Cliente
            };

            if (SQLiteHelper.GetConfiguracaoImpressora() != null)
                SQLiteHelper.UpdateConfiguracaoImpressora(impressora);
            else
                SQLiteHelper.AddConfiguracaoImpressora(impressora);

            result.Add(true, "Configuração cadastrada com sucesso");
            return result;
        }

        internal async Task IniciarServicoLeituraAzureBus()
        {
            Impressora impressora = SQLiteHelper.GetConfiguracaoImpressora();

            // With no saved row or no CNPJ, nothing starts and host keeps its previous value.
            if (impressora == null || string.IsNullOrEmpty(impressora.CNPJ))
                return;

            // A fila e a conexão seguem a regra da fila SAT (CNPJ_Serie), com "impressora" no lugar da série.
            var configuracaoFila = new Configuracao { CNPJ = impressora.CNPJ, Serie = "impressora", UrlFiscalApi = impressora.UrlFiscalApi, ServiceBusProducao = impressora.ServiceBusProducao };

            host = Host.CreateDefaultBuilder().
                                ConfigureServices((hostContext, services) =>
                                {
                                    // Registering a ready instance makes it a singleton, built by
                                    // ConfiguracaoSATViewModel from the queue settings.
                                    services.Add(new ServiceDescriptor(instance: ConfiguracaoSATViewModel.RetornarParametrosExecucaoServiceBus(configuracaoFila), serviceType: typeof(ParametrosExecucao)));
                                    services.AddHostedService<AzureBUSServiceWorkerImpressao>();
                                }).
                                Build();

            await host.StartAsync();
        }

        /// <summary>
        /// Because this is async void, callers cannot await the stop; LimparDadosSelecionados goes
        /// on clearing fields while the host is still stopping.
        /// </summary>
        internal async void DesligarServicoLeituraAzureBus()
        {
            if (host != null)
                await host.StopAsync();
        }

        public void LimparDadosSelecionados()
        {
            DesligarServicoLeituraAzureBus();
            // The fields are cleared directly, so no change notice is raised here; a caller that
            // wants the screen refreshed calls AtualizarBindings.
            _empresaSelecionada = null;
            DadosSelecionarEmpresa = null;
        }

        public void AtualizarBindings()
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ListagemEmpresa"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("EmpresaSelecionada"));
        }
    }
}
