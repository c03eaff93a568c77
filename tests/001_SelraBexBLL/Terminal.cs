using System;
using System.Collections.Generic;
using System.Reflection;
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig;
using Xunit;

// The DPOS stand-in keeps one terminal per process: the tests take turns on it.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SelraBex.Tests
{
    /// <summary>
    /// The DPOS stand-in (stubs/DPOSDRV through stubs/kernel32) started as QuasaZo.Configura starts it.
    /// </summary>
    internal static class Terminal
    {
        public static readonly QUASAZOProxy Proxy = new QUASAZOProxy();

        static Terminal()
        {
            Assert.Equal("8.22.02.07", Proxy.Versao());
            Proxy.Inicializar();
            Proxy.ConfigurarModoDesfazimento(ModoDesfazimento.Explicito);
            Proxy.InicializarCieloPremia("Fendatra POS", "1");
            Assert.Equal(0, Proxy.ConfigurarFluxoExternoQUASAZO5());
        }

        /// <summary>
        /// Registers one of the program's own callback classes (QuasaZoRegPDV*, created by QuasaZo.FuncoesBackground)
        /// and answers its Changed event as QuasaZo's handler would.
        /// </summary>
        public static object Registra(string classe, Action<object> aoChamar)
        {
            var tipo = typeof(QUASAZOProxy).Assembly.GetType("SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground." + classe, true);
            var objeto = Activator.CreateInstance(tipo, true);
            var evento = tipo.GetEvent("Changed");
            EventHandler manipulador = (s, e) => aoChamar(s);
            evento.AddEventHandler(objeto, Delegate.CreateDelegate(evento.EventHandlerType, manipulador.Target, manipulador.Method));
            Registrados.Add(objeto);
            return objeto;
        }

        // The callback classes free their pinned delegate when collected: they stay referenced.
        private static readonly List<object> Registrados = new List<object>();

        public static object Campo(object objeto, string nome) => objeto.GetType().GetField(nome).GetValue(objeto);

        public static void Chama(object objeto, string metodo, params object[] argumentos) =>
            objeto.GetType().GetMethod(metodo, BindingFlags.Public | BindingFlags.Instance).Invoke(objeto, argumentos);
    }
}
