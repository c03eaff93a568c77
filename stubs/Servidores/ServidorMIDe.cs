// Stand-in for MID-e, the tax authority's relay (reached by MIDClientService at UrlMidClient, here
// http://127.0.0.1:<port>/mide/). Any GET or POST under mide/ is answered with a reply of the shapes in
// 003's Domain/Entities/MIDe, built from the request: a voiding (Inutilizacao) when the resource names
// "inutiliz", a cancellation (RespostaSefaz + Cancelamento) when it names "cancel", else an
// authorisation (Autorizacao) of the key sent, with the sent body as its compressed XML.
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading;

namespace Servidores
{
    public partial class ServidorSubstituto
    {
        private static int _protocolos;

        [Rota("*", "mide/{*recurso}")]
        private Resposta RespostaMIDe(Requisicao requisicao)
        {
            JObject corpo = null;
            if (!string.IsNullOrWhiteSpace(requisicao.Corpo))
            {
                try
                {
                    corpo = JToken.Parse(requisicao.Corpo) as JObject;
                }
                catch (Exception)
                {
                    return Resposta.Json(new { cStat = "225", xMotivo = "Rejeição: Falha no Schema XML", nProt = (string)null, dhRetorno = DataRetorno() }, 400);
                }
            }

            string recurso = requisicao.Valores["recurso"];
            string chave = Campo(corpo, "chNFe") ?? recurso.Split('/').LastOrDefault(s => s.Length == 44 && s.All(char.IsDigit)) ?? GerarChave(recurso + requisicao.Corpo);
            string protocolo = "1" + DateTime.Now.ToString("yyMMddHHmmss") + (Interlocked.Increment(ref _protocolos) % 100).ToString("00");
            string justificativa = Campo(corpo, "Justificativa") ?? Campo(corpo, "xJust");

            if (recurso.IndexOf("inutiliz", StringComparison.OrdinalIgnoreCase) >= 0)
                return Resposta.Json(new
                {
                    cStat = "102",
                    xMotivo = "Inutilização de número homologado",
                    nProt = protocolo,
                    dhRetorno = DataRetorno(),
                    Justificativa = justificativa,
                    chNFe = chave,
                    XmlCompactado = Compactar(requisicao.Corpo)
                });

            if (recurso.IndexOf("cancel", StringComparison.OrdinalIgnoreCase) >= 0)
                return Resposta.Json(new
                {
                    cStat = "135",
                    xMotivo = "Evento registrado e vinculado a NF-e",
                    nProt = protocolo,
                    dhRetorno = DataRetorno(),
                    Justificativa = justificativa,
                    Comportamento = new { cStat = "135", TipoComportamento = 0 }
                });

            return Resposta.Json(new
            {
                cStat = "100",
                xMotivo = "Autorizado o uso da NF-e",
                nProt = protocolo,
                dhRetorno = DataRetorno(),
                chNFe = chave,
                Danfe = (string)null,
                xUrlDanfe = (string)null,
                XmlCompactado = Compactar(requisicao.Corpo),
                Comportamento = new { cStat = "100", TipoComportamento = 0 }
            });
        }

        private static string Campo(JObject corpo, string nome)
        {
            var valor = corpo?.GetValue(nome, StringComparison.OrdinalIgnoreCase);
            return valor == null || valor.Type == JTokenType.Null ? null : valor.ToString();
        }

        private static string DataRetorno()
        {
            return DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
        }

        /// <summary>
        /// 44 digits drawn from the request text, so the same request gives the same key.
        /// </summary>
        private static string GerarChave(string texto)
        {
            // The key is built from the hash bytes, each taken modulo 100 as two digits (byte 255
            // gives "55"), and the first 44 of the 64 digits are kept. A real NF-e access key ends
            // in a modulo-11 check digit, but these 44 digits carry no check digit.
            var digitos = new StringBuilder();
            using (var sha = System.Security.Cryptography.SHA256.Create())
            {
                foreach (byte b in sha.ComputeHash(Encoding.UTF8.GetBytes(texto ?? "")))
                    digitos.Append((b % 100).ToString("00"));
            }
            return digitos.ToString().Substring(0, 44);
        }

        private static string Compactar(string texto)
        {
            if (string.IsNullOrEmpty(texto))
                return null;
            using (var saida = new MemoryStream())
            {
                using (var gzip = new GZipStream(saida, CompressionMode.Compress))
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(texto);
                    gzip.Write(bytes, 0, bytes.Length);
                }
                return Convert.ToBase64String(saida.ToArray());
            }
        }
    }
}
