/*
 * Holds the SAT setup screen's state: the companies from the logged-in user's portals, the series
 * of the chosen company, and the current selection. SelecionarEmpresa exchanges the login token
 * for the company's token and loads its series. GravarConfiguracao saves the choice to the SQLite
 * configuration. IniciarServicoLeituraAzureBus reads that saved configuration back to build and
 * start a background host that reads a Service Bus queue. Both selection setters call
 * AtualizarBindings, so the view re-reads every bound name on each change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using BELSAZO.Scarf.Application;
using BELSAZO.Scarf.Application.AzureServiceBus;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Domain.Entities;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.WPFApp.Enum;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    public class ConfiguracaoSATViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing fields for the two selections; assigning them directly skips the change
        /// notifications the properties raise.
        /// </summary>
        public EmpresaViewModel _empresaSelecionada;
        public SerieViewModel _serieSelecionada;
        private ObservableCollection<EmpresaViewModel> _listagemEmpresa;
        private ObservableCollection<SerieViewModel> _listagemSerie;

        public static bool ServicoIniciado = false;

        /// <summary>
        /// Shared by every instance, so stopping the service works on whichever host was started
        /// last, even from another view model.
        /// </summary>
        public static IHost host;

        #region PropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
        #endregion
        #region Propriedades

        private LoginViewModel DadosUsuario { get; set; }
        /// <summary>
        /// Set only by SelecionarEmpresa; GravarConfiguracao reads its product list, so a company
        /// must be selected through that method before saving.
        /// </summary>
        private SelecionarEmpresaViewModel DadosSelecionarEmpresa { get; set; }
        public EmpresaViewModel EmpresaSelecionada 
        { 
            get { return _empresaSelecionada; } 
            set { _empresaSelecionada = value; AtualizarBindings(); }
        }
        public SerieViewModel SerieSelecionada 
        { 
            get { return _serieSelecionada; } 
            set { _serieSelecionada = value; AtualizarBindings(); }
        }
        public ObservableCollection<EmpresaViewModel> ListagemEmpresa { get { return _listagemEmpresa; } }
        public ObservableCollection<SerieViewModel> ListagemSerie { get { return _listagemSerie; } }
        #endregion
        #region Constructor

        /// <summary>
        /// The lists are built only when the user did not sign in with saved data; otherwise
        /// ListagemEmpresa and ListagemSerie stay null.
        /// </summary>
        public ConfiguracaoSATViewModel(LoginViewModel dadosUsuario)
        {
            DadosUsuario = dadosUsuario;

            if (!DadosUsuario.AcessouComDadosCadastrados)
            {
                InicializarListagens();

                SelecionarDadosIniciais();

                AtualizarBindings();
            }
         }

        #endregion
        #region Methods

        /// <summary>
        /// Returns without starting anything when there is no saved configuration or it has no
        /// series, and the stored service status is left unchanged.
        /// </summary>
        internal async Task IniciarServicoLeituraAzureBus()
        {
            Configuracao config = SQLiteHelper.GetConfiguracaoSat();

         

            if (config == null || string.IsNullOrEmpty(config.Serie))
            {
                return;
            }

            host = Host.CreateDefaultBuilder().
                                ConfigureServices((hostContext, services) =>
                                {
                                    // aqui eu registro qualquer coisa que eu quero usar no background.
                                    services.Add(new ServiceDescriptor(instance: RetornarParametrosExecucaoServiceBus(config), serviceType: typeof(ParametrosExecucao)));

                                    //Adiciono o Serviço 
                                    services.AddHostedService<AzureBUSServiceWorker>();
                                }).
                                Build();

            // The stored status is set to running only after StartAsync completes, so a failed
            // start does not mark the service as running.
            await host.StartAsync();

            SQLiteHelper.UpdateStatusServicoSat(true);

        }

        /// <summary>
        /// Builds the worker's parameters: the queue name is the CNPJ and series joined by an
        /// underscore, for example CNPJ 123 and series 1 give "123_1".
        /// </summary>
        internal static ParametrosExecucao RetornarParametrosExecucaoServiceBus(Configuracao configuracao)
        {

            string queue = configuracao.CNPJ + "_" + configuracao.Serie;

            // The development connection string is the default and is replaced by the production
            // one only when the configuration's ServiceBusProducao flag is set.
            string urlServiceBus = CriptDecript.Decrypt(AppConfig.Instance.URLServiceBusDev);

            if (configuracao.ServiceBusProducao)
            {
                urlServiceBus = CriptDecript.Decrypt(AppConfig.Instance.URLServiceBusProd);
            }


            return new ParametrosExecucao()
            {
                Queue = queue,
                ConnectionString = urlServiceBus,
                urlApiFiscal = configuracao.UrlFiscalApi,
                Producao = configuracao.ServiceBusProducao
            };
        }

        /// <summary>
        /// The caller cannot await this method, so the stored status may be written to stopped
        /// before StopAsync finishes. With no host, only the status is updated.
        /// </summary>
        internal async void DesligarServicoLeituraAzureBus()
        {
            if(host != null)
                await host.StopAsync();

            SQLiteHelper.UpdateStatusServicoSat(false);
        }

        /// <summary>
        /// During construction the series list is still null, because only SelecionarEmpresa fills
        /// it, so just the company can be preselected here.
        /// </summary>
        private void SelecionarDadosIniciais()
        {
            Configuracao configCadastrada = SQLiteHelper.GetConfiguracaoSat();

            if (configCadastrada != null && DadosUsuario.AcessouComDadosCadastrados)
            {
                var resultadoEmpresa = ListagemEmpresa.Where(i => i.CNPJ == configCadastrada.CNPJ);

                if (resultadoEmpresa.Count() > 0) EmpresaSelecionada = resultadoEmpresa.FirstOrDefault();

                if (ListagemSerie != null && ListagemSerie.Count() > 0)
                {
                    var resultadoSerie = ListagemSerie.Where(i => i.Serie == configCadastrada.Serie);
                    SerieSelecionada = resultadoSerie.FirstOrDefault();
                }
            }
            else
            {
                // Preselects only when the list holds exactly one company or exactly one series.
                // With zero or several entries the user must choose.
                if ((ListagemEmpresa.Count == 1)) EmpresaSelecionada = ListagemEmpresa.Where(i => i.Id == ListagemEmpresa.FirstOrDefault().Id).FirstOrDefault();
                if ((ListagemSerie != null && ListagemSerie.Count() > 0 && ListagemSerie.Count == 1)) SerieSelecionada = ListagemSerie.Where(i => i.Serie == ListagemSerie.FirstOrDefault().Serie).FirstOrDefault();
            }
        }

        private void InicializarListagens()
        {
            // A user with no portals gets an empty company list rather than null, so bindings and
            // the Count checks still work.
            if (!DadosUsuario.Portais.Any())
            {
                _listagemEmpresa = new ObservableCollection<EmpresaViewModel>(new List<EmpresaViewModel>());
                return;
            }

            var empresas = new List<EmpresaViewModel>();

            // Flattens portals into one list and copies each portal's id, name and classification
            // onto its companies. The classification later decides between production and
            // development.
            foreach (var portal in DadosUsuario.Portais)
            {
                foreach (var empresa in portal.Empresas)
                {
                    empresas.Add(new EmpresaViewModel()
                    {
                        Id = empresa.Id,
                        Nome = empresa.Nome,
                        CNPJ = empresa.CNPJ,
                        IdPortal = portal.Id,
                        NomePortal = portal.Nome,
                        IdClassificacao = portal.IdClassificacao
                    });
                }
            }

            _listagemEmpresa = new ObservableCollection<EmpresaViewModel>(empresas);

        }

        /// <summary>
        /// Stops the reader first and then deletes the saved configuration. When nothing is saved,
        /// only the service status changes.
        /// </summary>
        public void LimparDadosSelecionados()
        {
            DesligarServicoLeituraAzureBus();

            Configuracao config = SQLiteHelper.GetConfiguracaoSat();

            if (config != null)   
                SQLiteHelper.DeleteConfiguracaoSat(config.IdConfiguracao);
        }

        /// <summary>
        /// The result holds a single entry whose key tells success (true) or failure (false) and
        /// whose value is the message to show.
        /// </summary>
        public Dictionary<bool, string> GravarConfiguracao()
        {
            Dictionary<bool, string> result = new Dictionary<bool, string>();

            // A series whose IdModeloNf is zero counts as not chosen.
            if (SerieSelecionada == null || (SerieSelecionada != null && SerieSelecionada.IdModeloNf == 0))
            {
                result.Add(false, "Série não informada");
                return result;
            }

            Configuracao configuracao = new Configuracao()
            {
                Serie = SerieSelecionada.Serie,
                CNPJ = EmpresaSelecionada.CNPJ,
                IdEmpresa = EmpresaSelecionada.Id,
                NomeEmpresa = EmpresaSelecionada.Nome,
                Logado = true,
                UrlFiscalApi = DadosSelecionarEmpresa.Produtos.First(p => p.Produto == "BELSAZO.Fiscal.WebApi").Url.ToString(),
                ServicoExecutando = false,
                ServiceBusProducao = EmpresaSelecionada.IdClassificacao.Value == (int)TipoClassificacaoPortalEnum.Cliente
            };

            // Only one configuration is kept: an existing one is updated, otherwise a new one is
            // added.
            if (SQLiteHelper.GetConfiguracaoSat() != null)
                SQLiteHelper.UpdateConfiguracaoSat(configuracao);
            else
                SQLiteHelper.AddConfiguracaoSat(configuracao);

            result.Add(true, "Configuração cadastrada com sucesso");

            return result;

        }

        /// <summary>
        /// Raises change notifications for the listed names, including the panel and button
        /// visibility names, so the view re-reads them.
        /// </summary>
        public void AtualizarBindings()
        {
            NotifyPropertyChanged("ListagemEmpresa");
            NotifyPropertyChanged("EmpresaSelecionada");
            NotifyPropertyChanged("LimparEmpresaSelecionadaVisibility");

            NotifyPropertyChanged("ListagemSerie");
            NotifyPropertyChanged("SerieSelecionada");
            NotifyPropertyChanged("LimparSerieSelecionadaVisibility");

            NotifyPropertyChanged("panelGeralSerie");
            NotifyPropertyChanged("painelSerie");

            NotifyPropertyChanged("panelGeralBotoes");
            NotifyPropertyChanged("panelGeralBotaoSelecionar");
        }

        public Configuracao ObterConfiguracao()
        {
            return SQLiteHelper.GetConfiguracaoSat();
        }

        /// <summary>
        /// Troca o token do login pelo da empresa selecionada e carrega as séries dela.
        /// </summary>
        public SelecionarEmpresaViewModel SelecionarEmpresa()
        {
            // Without a company, an error result is returned and no service call is made.
            if (EmpresaSelecionada == null) return new SelecionarEmpresaViewModel { MensagemErro = "Empresa não informada" };
            DadosSelecionarEmpresa = WCF.ServicoPortalBeltaro.Instancia.SelecionarEmpresa(DadosUsuario.TokenTemporario, EmpresaSelecionada.Id);
            // A null or error response is returned unchanged, and the series list from any earlier
            // company is kept.
            if (DadosSelecionarEmpresa == null || !string.IsNullOrEmpty(DadosSelecionarEmpresa.MensagemErro)) return DadosSelecionarEmpresa;
            // A null series response becomes an empty list. A single series is selected at once,
            // which refreshes the bindings through the setter.
            _listagemSerie = new ObservableCollection<SerieViewModel>(WCF.ServicoPortalBeltaro.Instancia.ListarSeries(DadosSelecionarEmpresa.TokenJWT) ?? new List<SerieViewModel>());
            if (_listagemSerie.Count == 1) SerieSelecionada = _listagemSerie[0];
            return DadosSelecionarEmpresa;
        }


        #endregion
    }
}
