/*
 * Turns a thermal print request into one byte buffer and routes it to a printer. Characters the
 * request uses to carry control codes are mapped back first. Each logo is downloaded and stored in
 * the buffer as LOGOn, and the text's references to its .pcx file name are rewritten to that name.
 * The text itself comes last.
 */
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.Infrastructure;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.ViewModels;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;

namespace BELSAZO.Scarf.Application
{
    public class ImpressaoTermicaService
    {
        public void Imprimir(ImpressaoTermicaViewModel impressao)
        {
            SpeedTracer.Trace("Dados para impressão térmica após conversão: {0}", JsonConvert.SerializeObject(impressao));

            byte[] conteudoParaImpressao = RetornarConteudoParaImpressao(impressao.Conteudo, impressao.Logomarcas, impressao.PrefixoUrlLogomarca, impressao.UrlBlobLogomarcas);

            // When ImprimeNaPorta is false, PortaImpressora is ignored and the USB overload
            // without a printer name is used.
            if (!impressao.ImprimeNaPorta)
            {
                ImpressaoEmPortaService.ImprimirViaPortaUSB(conteudoParaImpressao);
                return;
            }

            // The port name is trimmed and upper-cased before the check, so " com3" takes the
            // serial path. Any other name goes to the generic Imprimir.
            if (impressao.PortaImpressora.Trim().ToUpper().StartsWith("COM"))
                ImpressaoEmPortaService.ImprimirViaPortaCOM(conteudoParaImpressao, impressao.PortaImpressora);
            else
                ImpressaoEmPortaService.Imprimir(conteudoParaImpressao, impressao.PortaImpressora);
        }

        private byte[] RetornarConteudoParaImpressao(string conteudo, string[] logomarcas, string prefixoUrl, string[] urlsBlob)
        {
            var bytesHelper = new BytesHelper();
            byte[] conteudoParaRetorno = new byte[0];

            conteudo = SubstituirCaracteresEspeciais(conteudo);

            // The #IMAGEM# marker puts one GK command at the very start of the buffer and is
            // removed from the text wherever it appeared.
            if (conteudo.IndexOf("#IMAGEM#") >= 0)
            {
                conteudoParaRetorno = bytesHelper.ConcatenarBytes(conteudoParaRetorno, "GK\"*\"\n");
                conteudo = conteudo.Replace("#IMAGEM#", "");
            }

            var urlsLogomarcas = ObterUrlsLogomarcas(logomarcas, prefixoUrl, urlsBlob);

            // Numbering is one-based by position, so x = 0 yields LOGO1. Each logo adds a GM
            // header with its name and byte length, then the raw image bytes, then an N line.
            // Inside the loop the text is only rewritten, not emitted.
            for (int x = 0; x < urlsLogomarcas.Count(); x++)
            {
                string url = urlsLogomarcas[x].Trim();

                conteudo = SubstituirLogomarcasNoConteudo(conteudo, url, x);

                var imgBytes = BaixarBytesImagem(url);

                conteudoParaRetorno = bytesHelper.ConcatenarBytes(conteudoParaRetorno, "GM\"LOGO" + (x + 1) + "\"" + imgBytes.Length + "\n");
                conteudoParaRetorno = bytesHelper.ConcatenarBytes(conteudoParaRetorno, imgBytes);
                conteudoParaRetorno = bytesHelper.ConcatenarBytes(conteudoParaRetorno, "N\n");
            }

            // The text goes after every logo block, so each image is stored before the text that
            // references it.
            conteudoParaRetorno = bytesHelper.ConcatenarBytes(conteudoParaRetorno, conteudo);

            return conteudoParaRetorno;
        }

        private string SubstituirLogomarcasNoConteudo(string conteudo, string arquivoNome, int iteracao)
        {
            string chaveParaSubstituirLogomarca = arquivoNome;

            // Only values containing a slash are reduced to the bare file name. For example,
            // "logos/abc.pcx" gives the key "abc", so "abc.pcx" in the text becomes LOGO1 on the
            // first pass. A value without slashes is used whole, with ".pcx" appended.
            if (chaveParaSubstituirLogomarca.Contains("/") || chaveParaSubstituirLogomarca.Contains("\\"))
                chaveParaSubstituirLogomarca = Path.GetFileNameWithoutExtension(chaveParaSubstituirLogomarca);

            string logomarcaNome = chaveParaSubstituirLogomarca + ".pcx";
            string novaChaveSubstituida = "LOGO" + (iteracao + 1).ToString();

            return conteudo.Replace(logomarcaNome, novaChaveSubstituida);
        }

        private byte[] BaixarBytesImagem(string urlLogo)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(urlLogo);
            request.Method = HttpMethod.Get.Method;
            // The timeout is 10000 ms. A failed request or an error status throws from GetResponse
            // and aborts the whole print job.
            request.Timeout = 10000;

            HttpWebResponse response = (HttpWebResponse)request.GetResponse();

            byte[] fileContent = new byte[0];

            using (Stream respStream = response.GetResponseStream())
            {
                int b = respStream.ReadByte();

                while (b != -1)
                {
                    Array.Resize(ref fileContent, fileContent.Length + 1);
                    fileContent[fileContent.Length - 1] = (byte)b;

                    b = respStream.ReadByte();
                }
            }

            return fileContent;
        }

        private string SubstituirCaracteresEspeciais(string conteudo)
        {
            // The inline comments list what each character turns into. A literal ÿ, þ, ý or ü
            // typed in the text is converted too.
            return conteudo
                .Replace('ÿ', '\n') //Substituição de   \n    enviado por parâmetro HTML
                .Replace('þ', '\"') //Substituição de  \"    enviado por parâmetro HTML  
                .Replace('ý', '\r') //Substituição de   \r    enviado por paramñetro HTML
                .Replace('ü', '\x02'); //Substituição de \x02    enviado por parâmetro HTML
        }

        private List<string> ObterUrlsLogomarcas(string[] logomarcas, string prefixoUrl, string[] urlsBlob)
        {
            // Blob URLs win when at least one is non-empty; logomarcas and prefixoUrl are then
            // ignored. Otherwise each non-empty name is trimmed and wrapped, so prefix "P/" and "
            // abc " give "P/abc.pcx". A null list gives no logos.
            if (urlsBlob != null && urlsBlob.Any(url => !string.IsNullOrEmpty(url)))
                return urlsBlob.Where(url => !string.IsNullOrEmpty(url)).ToList();

            if (logomarcas == null)
                return new List<string>();

            return logomarcas.Where(url => !string.IsNullOrEmpty(url))
                        .Select((logo, index) => prefixoUrl + logo.Trim() + ".pcx")
                        .ToList();
        }
    }
}
