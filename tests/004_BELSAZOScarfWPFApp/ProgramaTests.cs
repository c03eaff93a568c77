using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Azure.Messaging.ServiceBus.Administration;
using BELSAZO.Scarf.Application.AzureServiceBus;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.WPFApp.ViewModel;
using BELSAZO.Scarf.WPFApp.WCF;
using Newtonsoft.Json.Linq;
using Servidores;
using Xunit;

namespace BELSAZO.Scarf.WPFApp.Tests
{
    /// <summary>
    /// The stand-in servers on the port of the program's UrlPortalBeltaro, with one portal supervisor
    /// (two portals: a client one, IdClassificacao 3, and a test one); a fresh settings database.
    /// </summary>
    public class Ambiente : IDisposable
    {
        /// <summary>
        /// These match the user stored below; tests that expect a refusal pass a different
        /// password.
        /// </summary>
        public const string Login = "supervisor", Senha = "s3nh@-Teste";
        public ServidorSubstituto Servidor { get; }

        public Ambiente()
        {
            var portal = new Uri(ConfigurationManager.AppSettings["UrlPortalBeltaro"]);
            var pasta = Path.Combine(Path.GetTempPath(), "portal004-" + Guid.NewGuid().ToString("N"));
            // A fresh stand-in bus, so a queue left by an earlier run does not pass for one the worker created.
            Environment.SetEnvironmentVariable("STUB_SERVICEBUS_DIR", Path.Combine(pasta, "servicebus"));
            Servidor = new ServidorSubstituto(portal.Port, pasta);
            // Company 10 has one series, 5, which the SAT test expects to be picked. Company 20
            // has series 1 and series 2, the latter with IdModeloNf 0, used by the invalid-series
            // theory and the printer test. The login test expects the CNPJs in this portal order.
            Servidor.GuardarUsuarioPortal(Login, Senha, JObject.Parse(@"{
                'Usuario': { 'Id': 7, 'NomeCompleto': 'Supervisor', 'Email': 's@loja', 'SupervisorPortal': true, 'SupervisorRede': false },
                'Portais': [
                  { 'Id': 1, 'Nome': 'Clientes', 'IdClassificacao': 3, 'Empresas': [
                    { 'Id': 10, 'Nome': 'Loja Centro', 'CNPJ': '11222333000144', 'Series': [ { 'Serie': '5', 'Automatica': 'S', 'Modelo': '59', 'IdModeloNf': 59 } ] } ] },
                  { 'Id': 2, 'Nome': 'Testes', 'IdClassificacao': 6, 'Empresas': [
                    { 'Id': 20, 'Nome': 'Loja Teste', 'CNPJ': '99888777000166', 'Series': [
                      { 'Serie': '1', 'Automatica': 'S', 'Modelo': '59', 'IdModeloNf': 59 }, { 'Serie': '2', 'Automatica': 'N', 'Modelo': '65', 'IdModeloNf': 0 } ] } ] } ] }"));
            Servidor.Iniciar();
            // The settings database is rebuilt from nothing once for the class; the ProgramaTests
            // constructor then clears rows between tests.
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configuracaoSAT.sqlite"));
            SQLiteHelper.MontarAmbiente();
        }

        public LoginViewModel Entrar() => ServicoPortalBeltaro.Instancia.FazerLogin(Login, Senha);

        /// <summary>Whether the started worker created its queue on the (stand-in) bus of the settings.</summary>
        public static bool FilaCriada(string fila, bool producao)
        {
            // The bus connection string from the settings is decrypted before the admin client
            // uses it; producao picks the production or development bus, and each test passes the
            // value matching the ServiceBusProducao saved with its row.
            var bus = new ServiceBusAdministrationClient(CriptDecript.Decrypt(producao ? AppConfig.Instance.URLServiceBusProd : AppConfig.Instance.URLServiceBusDev));
            // The worker may create its queue after the start call returns, so this polls for up
            // to 5000 ms and returns false if the queue never appears; .Result blocks on each
            // async query.
            return SpinWait.SpinUntil(() => bus.QueueExistsAsync(fila).Result, 5000);
        }

        public void Dispose() => Servidor.Dispose();
    }

    /// <summary>
    /// xUnit builds one Ambiente for all tests of this class and a new ProgramaTests for each test.
    /// </summary>
    public class ProgramaTests : IClassFixture<Ambiente>
    {
        private readonly Ambiente _ambiente;

        public ProgramaTests(Ambiente ambiente)
        {
            _ambiente = ambiente;
            // The database outlives single tests, so any saved SAT row and the printer row are
            // removed first, giving the null and refusal checks below an empty store.
            var sat = SQLiteHelper.GetConfiguracaoSat();
            if (sat != null) SQLiteHelper.DeleteConfiguracaoSat(sat.IdConfiguracao);
            SQLiteHelper.DeleteConfiguracaoImpressora();
        }

        [Fact]
        public void Login_DoPortal_TrazUsuarioSupervisorEEmpresas()
        {
            var login = _ambiente.Entrar();

            Assert.False(ServicoPortalBeltaro.Instancia.Erro);
            Assert.Null(login.MensagemErro);
            Assert.True(login.Usuario.SupervisorPortal);
            Assert.Equal(Ambiente.Login, login.Usuario.Login);
            Assert.NotEqual(Guid.Empty, login.TokenTemporario);
            // Companies come flattened in portal order: the client portal's company first, then
            // the test portal's.
            Assert.Equal(new[] { "11222333000144", "99888777000166" }, login.Portais.SelectMany(p => p.Empresas).Select(e => e.CNPJ));
        }

        [Fact]
        public void Login_Recusado_TrazMensagemDoPortal()
        {
            var retorno = ServicoPortalBeltaro.Instancia.FazerLogin(Ambiente.Login, "errada");

            // A refused login is not a service error: Erro stays false and the portal's message
            // comes back with no user.
            Assert.False(ServicoPortalBeltaro.Instancia.Erro);
            Assert.Null(retorno.Usuario);
            Assert.Equal("Usuário ou senha inválidos.", retorno.MensagemErro);
        }

        [Fact]
        public void Login_SemServico_MarcaErro()
        {
            _ambiente.Servidor.Parar();
            try
            {
                Assert.Null(ServicoPortalBeltaro.Instancia.FazerLogin(Ambiente.Login, Ambiente.Senha));
                Assert.True(ServicoPortalBeltaro.Instancia.Erro);
            }
            finally { _ambiente.Servidor.Iniciar(); }
        }

        /// <summary>
        /// The SAT screen's jobs below WPF: login, select the company (series from the portal), save,
        /// then the start's restart of the SAT queue worker from the saved row (its queue on the bus), and its stop.
        /// </summary>
        [Fact]
        public async Task ConfiguracaoSat_GravadaELidaNoInicio_IniciaEParaOServico()
        {
            var tela = new ConfiguracaoSATViewModel(_ambiente.Entrar());
            tela.EmpresaSelecionada = tela.ListagemEmpresa.Single(e => e.Id == 10);

            Assert.Null(tela.SelecionarEmpresa().MensagemErro);
            Assert.Equal("5", tela.SerieSelecionada.Serie);
            // GravarConfiguracao returns success-and-message pairs; a successful save yields one
            // pair with true.
            Assert.True(tela.GravarConfiguracao().Single().Key);

            var gravada = SQLiteHelper.GetConfiguracaoSat();
            Assert.Equal(("11222333000144", "5", 10, "Loja Centro", true, _ambiente.Servidor.Endereco),
                (gravada.CNPJ, gravada.Serie, gravada.IdEmpresa, gravada.NomeEmpresa, gravada.ServiceBusProducao, gravada.UrlFiscalApi));

            var programa = new MainWindowViewModel();
            Assert.NotNull(programa.AutenticarComUltimoLogin());
            await programa.IniciarFilaAzureServiceBusSAT();
            Assert.True(SQLiteHelper.GetConfiguracaoSat().ServicoExecutando);
            // The queue name joins CNPJ and series with an underscore: 11222333000144 and 5 give
            // 11222333000144_5, checked on the production bus.
            Assert.True(Ambiente.FilaCriada("11222333000144_5", true));

            // The host is static on the view model, so it is stopped here; otherwise the worker
            // would be left running after the test.
            await ConfiguracaoSATViewModel.host.StopAsync();
        }

        /// <summary>
        /// Series 2 exists but has IdModeloNf 0, and null matches no series, so nothing is
        /// selected; both must be refused with the same message and leave the store empty.
        /// </summary>
        [Theory]
        [InlineData("2")] // IdModeloNf 0
        [InlineData(null)]
        public void ConfiguracaoSat_SemSerieValida_NaoGrava(string serie)
        {
            var tela = new ConfiguracaoSATViewModel(_ambiente.Entrar());
            tela.EmpresaSelecionada = tela.ListagemEmpresa.Single(e => e.Id == 20);
            tela.SelecionarEmpresa();
            // Both series are listed, including the one with IdModeloNf 0, so the refusal comes
            // only at save time.
            Assert.Equal(2, tela.ListagemSerie.Count);
            tela.SerieSelecionada = tela.ListagemSerie.FirstOrDefault(s => s.Serie == serie);

            var retorno = tela.GravarConfiguracao().Single();

            Assert.Equal((false, "Série não informada"), (retorno.Key, retorno.Value));
            Assert.Null(SQLiteHelper.GetConfiguracaoSat());
        }

        [Fact]
        public void SelecionarEmpresa_ForaDaSessao_TrazMensagemDoPortal()
        {
            var login = _ambiente.Entrar();
            // A random token no longer matches the login's session, so the portal answers with its
            // expired-session message and the series list stays null.
            login.TokenTemporario = Guid.NewGuid();
            var tela = new ConfiguracaoSATViewModel(login);
            tela.EmpresaSelecionada = tela.ListagemEmpresa.First();

            Assert.Equal("Sessão expirada. Faça o login novamente.", tela.SelecionarEmpresa().MensagemErro);
            Assert.Null(tela.ListagemSerie);
        }

        /// <summary>
        /// The printer screen's jobs below WPF: select and save the company, the start's restart of the
        /// image-print worker from the saved row, and its stop.
        /// </summary>
        [Fact]
        public async Task ConfiguracaoImpressora_GravadaELidaNoInicio_IniciaEParaOServico()
        {
            var tela = new ConfiguracaoImpressoraViewModel(_ambiente.Entrar());
            // Saving before any company is chosen is refused.
            Assert.False(tela.GravarConfiguracaoImpressora().Single().Key);
            tela.EmpresaSelecionada = tela.ListagemEmpresa.Single(e => e.Id == 20);
            Assert.Null(tela.SelecionarEmpresa().MensagemErro);
            Assert.True(tela.GravarConfiguracaoImpressora().Single().Key);

            var gravada = SQLiteHelper.GetConfiguracaoImpressora();
            Assert.Equal(("99888777000166", 20, "Loja Teste", false, _ambiente.Servidor.Endereco),
                (gravada.CNPJ, gravada.IdEmpresa, gravada.NomeEmpresa, gravada.ServiceBusProducao, gravada.UrlFiscalApi));

            await new MainWindowViewModel().IniciarFilaAzureServiceBusImpressora();
            // The printer queue is the CNPJ plus "_impressora", checked on the development bus
            // because the saved row has ServiceBusProducao false.
            Assert.True(Ambiente.FilaCriada("99888777000166_impressora", false));
            await ConfiguracaoImpressoraViewModel.host.StopAsync();
        }
    }
}
