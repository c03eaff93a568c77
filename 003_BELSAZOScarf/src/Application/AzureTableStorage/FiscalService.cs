/*
 * Posts a JSON body to the fiscal API at the base URL given to the constructor.
 * GravarDadosRetornoMIDe wraps its three values in a body and sends it to the
 * AtualizaRequisicaoSat resource through PostFiscal, which reports only whether the reply was 200
 * OK.
 */
using BELSAZO.Scarf.Infrastructure.Logging;
using Newtonsoft.Json;
using RestSharp;
using System.Net;

namespace BELSAZO.Scarf.Application.AzureTableStorage
{
    public class FiscalService
    {
        public string URL_FISCAL_CONTEXT { get; set; }
        public const string RESOURCE_ATUALIZAR_REQUISICAO_SAT = "api/Sat/AtualizaRequisicaoSat";

        public FiscalService(string urlApiFiscal)
        {
            URL_FISCAL_CONTEXT = urlApiFiscal;
        }

        public bool GravarDadosRetornoMIDe(string mensagem, int idRequisicao, bool producao)
        {
            // The property names here become the JSON field names that are sent.
            var body = new { idRequisicao = idRequisicao, producao = producao, mensagem = mensagem };

            return PostFiscal(body, RESOURCE_ATUALIZAR_REQUISICAO_SAT);
        }

        public bool PostFiscal(object body, string resource)
        {
            // This sets the process-wide protocol list to TLS 1.2 alone, and it applies to every
            // later connection too.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            var corpoJson = JsonConvert.SerializeObject(body);

            SpeedTracer.Trace($"body: {corpoJson}");
            SpeedTracer.Trace($"resource: {resource.ToString()}");
            SpeedTracer.Trace($"URL_FISCAL_CONTEXT: {URL_FISCAL_CONTEXT.ToString()}");

            var request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(body);

            var client = new RestClient(URL_FISCAL_CONTEXT);
            // Timeout is in milliseconds: 120000 is two minutes.
            client.Timeout = 120000;

            var response = client.Execute(request);
            // Any other status, including other 2xx codes, gives false after tracing.
            if (response.StatusCode == HttpStatusCode.OK) return true;
            SpeedTracer.Trace($"response.StatusCode : {response.StatusCode}");
            SpeedTracer.Trace($"response.ErrorMessage : {response.ErrorMessage}");

            return false;
        }
    }
}
