using BELSAZO.Scarf.Infrastructure.Api;
using Servidores;
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    /// <summary>
    /// Started once for the tests of the queue workers and of the ERP's requests: the stand-in server
    /// program on the port of UrlMidClient and the ERP listener as the program starts it. Printers,
    /// queues and journals are the stand-ins' folders.
    /// </summary>
    public sealed class Substitutos : IDisposable
    {
        public ServidorSubstituto Servidor { get; }

        public Substitutos()
        {
            Servidor = new ServidorSubstituto(new Uri(ConfigurationManager.AppSettings["UrlMidClient"]).Port,
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "servidores-" + Guid.NewGuid().ToString("N")));
            Servidor.Iniciar();
            ServidorRequisicoesErp.Iniciar();
            // 002's cheque printer logs to C:\fendatra\; under MONO_IOMAP that is C:/fendatra beside the current folder.
            Directory.CreateDirectory(Path.Combine("C:", "fendatra"));
        }

        public void Dispose()
        {
            ServidorRequisicoesErp.Parar();
            Servidor.Parar();
        }

        /// <summary>POSTs a JSON body to a route of the ERP listener.</summary>
        public static (int Status, string Corpo) Enviar(string rota, string json)
        {
            using (var cliente = new HttpClient())
            {
                var resposta = cliente.PostAsync($"http://localhost:{Helpers.AppConfig.Instance.PortaRequisicoesErp}/{rota}", new StringContent(json, Encoding.UTF8, "application/json")).Result;
                return ((int)resposta.StatusCode, resposta.Content.ReadAsStringAsync().Result);
            }
        }

        /// <summary>Folder of a printer of the spooler stand-in (created: the printer is installed).</summary>
        public static string Impressora(string nome)
        {
            var raiz = Environment.GetEnvironmentVariable("STUB_PRINTER_DIR");
            var pasta = Path.GetFullPath(Path.Combine(string.IsNullOrEmpty(raiz) ? "impressoras" : raiz, nome));
            Directory.CreateDirectory(pasta);
            return pasta;
        }

        /// <summary>The documents a printer received while the action ran.</summary>
        public static byte[][] Impressos(string impressora, Action acao)
        {
            var pasta = Impressora(impressora);
            var antes = Directory.GetFiles(pasta, "*.prn");
            acao();
            return Directory.GetFiles(pasta, "*.prn").Except(antes).OrderBy(a => a).Select(File.ReadAllBytes).ToArray();
        }

        /// <summary>The lines a native stand-in added to its journal while the action ran.</summary>
        public static string[] Diario(string dispositivo, Action acao)
        {
            var raiz = Environment.GetEnvironmentVariable("STUB_JOURNAL_DIR");
            var arquivo = Path.Combine(string.IsNullOrEmpty(raiz) ? "journal" : raiz, dispositivo + ".log");
            var antes = File.Exists(arquivo) ? File.ReadAllLines(arquivo).Length : 0;
            acao();
            return File.Exists(arquivo) ? File.ReadAllLines(arquivo).Skip(antes).ToArray() : new string[0];
        }

        public static T Esperar<T>(Func<T> leitura, int segundos = 20) where T : class
        {
            var relogio = Stopwatch.StartNew();
            T valor;
            while ((valor = leitura()) == null && relogio.Elapsed.TotalSeconds < segundos)
                Thread.Sleep(100);
            return valor;
        }

        public static string Latin(byte[] bytes) => Encoding.GetEncoding(28591).GetString(bytes);
    }

    [CollectionDefinition("Substitutos")]
    public class ColecaoSubstitutos : ICollectionFixture<Substitutos> { }
}
