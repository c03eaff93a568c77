// Stand-in server program: starts every stand-in server (see ServidorSubstituto.cs) on the port of
// its App.config (or the first argument) and keeps running until Ctrl+C or kill.
using System;
using System.Configuration;
using System.IO;
using System.Threading;

namespace Servidores
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int porta = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Porta"]);
            string pasta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["PastaDados"] ?? "dados");

            using (var servidor = new ServidorSubstituto(porta, pasta))
            {
                servidor.Iniciar();
                Console.WriteLine("Servidores substitutos em {0} (dados em {1})", servidor.Endereco, pasta);

                var fim = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; fim.Set(); };
                fim.WaitOne();
            }
        }
    }
}
