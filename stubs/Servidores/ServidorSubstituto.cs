// Stand-in for the HTTP servers the agent calls (MID-e relay, fiscal API, CRM, blob downloads...):
// one System.Net.HttpListener on 127.0.0.1 dispatching each request to a route.
//
// Extension point: each stand-in server is one file holding a part of the partial class
// ServidorSubstituto, with methods `Resposta Nome(Requisicao requisicao)` marked
// [Rota("GET" | "POST" | "*", "path/{name}/{*rest}")]. Adding such a file adds its routes; nothing
// else needs changing. Data the stand-ins keep or serve lives under PastaDados (see Pasta()).
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;

namespace Servidores
{
    /// <summary>
    /// Marks a method of ServidorSubstituto as the answer to a method and path template:
    /// literal segments, {name} for one segment, {*name} for the rest of the path.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class RotaAttribute : Attribute
    {
        public string Metodo { get; }
        public string Modelo { get; }

        public RotaAttribute(string metodo, string modelo)
        {
            Metodo = metodo;
            Modelo = modelo;
        }
    }

    public class Requisicao
    {
        public string Corpo { get; set; }
        public Dictionary<string, string> Valores { get; set; }
        public NameValueCollection Cabecalhos { get; set; }
    }

    public class Resposta
    {
        public int Status { get; set; } = 200;
        public string TipoConteudo { get; set; } = "application/json; charset=utf-8";
        public byte[] Conteudo { get; set; } = new byte[0];

        public static Resposta Json(object valor, int status = 200)
        {
            return new Resposta { Status = status, Conteudo = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(valor)) };
        }

        public static Resposta Bytes(byte[] conteudo, string tipoConteudo)
        {
            return new Resposta { Conteudo = conteudo, TipoConteudo = tipoConteudo };
        }
    }

    public partial class ServidorSubstituto : IDisposable
    {
        private class Rota
        {
            public string Metodo;
            public string[] Segmentos;
            public MethodInfo Acao;
        }

        private readonly List<Rota> _rotas;
        private HttpListener _ouvinte;

        public int Porta { get; }
        public string PastaDados { get; }
        public string Endereco => $"http://127.0.0.1:{Porta}/";

        public ServidorSubstituto(int porta, string pastaDados)
        {
            Porta = porta;
            PastaDados = pastaDados;
            // Routes with a {*rest} segment are tried last, so fixed paths win.
            _rotas = GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                .SelectMany(m => m.GetCustomAttributes<RotaAttribute>().Select(a => new Rota
                {
                    Metodo = a.Metodo,
                    Segmentos = Dividir(a.Modelo),
                    Acao = m
                }))
                .OrderBy(r => r.Segmentos.Any(s => s.StartsWith("{*")))
                .ToList();
        }

        public void Iniciar()
        {
            _ouvinte = new HttpListener();
            _ouvinte.Prefixes.Add(Endereco);
            _ouvinte.Start();
            new Thread(Escutar) { IsBackground = true, Name = "ServidorSubstituto" }.Start();
        }

        public void Parar()
        {
            if (_ouvinte == null)
                return;
            _ouvinte.Close();
            _ouvinte = null;
        }

        public void Dispose()
        {
            Parar();
        }

        /// <summary>
        /// A folder under PastaDados, created when missing.
        /// </summary>
        public string Pasta(string nome)
        {
            string pasta = Path.Combine(PastaDados, nome);
            Directory.CreateDirectory(pasta);
            return pasta;
        }

        private void Escutar()
        {
            var ouvinte = _ouvinte;
            while (ouvinte.IsListening)
            {
                HttpListenerContext contexto;
                try
                {
                    contexto = ouvinte.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Atender(contexto));
            }
        }

        private void Atender(HttpListenerContext contexto)
        {
            Resposta resposta;
            try
            {
                resposta = Despachar(contexto.Request);
            }
            catch (Exception ex)
            {
                resposta = Resposta.Json(new { erro = ex.Message }, 500);
            }

            try
            {
                contexto.Response.StatusCode = resposta.Status;
                contexto.Response.ContentType = resposta.TipoConteudo;
                contexto.Response.ContentLength64 = resposta.Conteudo.Length;
                contexto.Response.OutputStream.Write(resposta.Conteudo, 0, resposta.Conteudo.Length);
                contexto.Response.Close();
            }
            catch (Exception)
            {
                // The client went away.
            }
        }

        private Resposta Despachar(HttpListenerRequest pedido)
        {
            string[] caminho = Dividir(pedido.Url.AbsolutePath);

            foreach (var rota in _rotas)
            {
                if (rota.Metodo != "*" && !string.Equals(rota.Metodo, pedido.HttpMethod, StringComparison.OrdinalIgnoreCase))
                    continue;

                var valores = Casar(rota.Segmentos, caminho);
                if (valores == null)
                    continue;

                string corpo;
                using (var leitor = new StreamReader(pedido.InputStream, pedido.ContentEncoding ?? Encoding.UTF8))
                    corpo = leitor.ReadToEnd();

                var requisicao = new Requisicao
                {
                    Corpo = corpo,
                    Valores = valores,
                    Cabecalhos = pedido.Headers
                };
                try
                {
                    return (Resposta)rota.Acao.Invoke(this, new object[] { requisicao });
                }
                catch (TargetInvocationException ex)
                {
                    throw ex.InnerException;
                }
            }

            return Resposta.Json(new { erro = "Rota não encontrada: " + pedido.HttpMethod + " " + pedido.Url.AbsolutePath }, 404);
        }

        private static Dictionary<string, string> Casar(string[] modelo, string[] caminho)
        {
            var valores = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < modelo.Length; i++)
            {
                string segmento = modelo[i];
                if (segmento.StartsWith("{*"))
                {
                    valores[segmento.Substring(2, segmento.Length - 3)] = string.Join("/", caminho.Skip(i));
                    return valores;
                }
                if (i >= caminho.Length)
                    return null;
                if (segmento.StartsWith("{"))
                    valores[segmento.Substring(1, segmento.Length - 2)] = caminho[i];
                else if (!string.Equals(segmento, caminho[i], StringComparison.OrdinalIgnoreCase))
                    return null;
            }
            return modelo.Length == caminho.Length ? valores : null;
        }

        private static string[] Dividir(string caminho)
        {
            return caminho.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(Uri.UnescapeDataString)
                .ToArray();
        }
    }
}
