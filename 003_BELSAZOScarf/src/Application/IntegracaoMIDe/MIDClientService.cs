/*
 * Sends GET and POST requests to the base URL read from the UrlMidClient app setting and
 * deserializes a 200 OK body as JSON into T. Any other status is traced, and the caller gets
 * default(T): null for reference types, zero or false for value types.
 */
using BELSAZO.Scarf.Infrastructure.Logging;
using RestSharp;
using RestSharp.Serialization.Json;
using System.Configuration;
using System.Net;

namespace BELSAZO.Scarf.Application.IntegracaoMIDe
{
    public class MIDClientService
    {
        public string URL_MID_CLIENT { get; set; }

        public MIDClientService()
        {
            // A missing UrlMidClient key yields null here, so ToString throws and the service
            // can't be built.
            URL_MID_CLIENT = ConfigurationManager.AppSettings["UrlMidClient"].ToString();
        }

        public T PostMID<T>(object body, string resource)
        {
            var request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(body);

            var client = new RestClient(URL_MID_CLIENT);
            // 120000 milliseconds, two minutes, per request.
            client.Timeout = 120000;

            var response = client.Execute(request);
            if (response.StatusCode == HttpStatusCode.OK) return new JsonDeserializer().Deserialize<T>(response);
            SpeedTracer.Trace($"Erro ao efetuar post no mid-e: {response.StatusCode}");
            return default(T);
        }

        public T GetMID<T>(string resource)
        {
            var request = new RestRequest(resource, Method.GET);
            var client = new RestClient(URL_MID_CLIENT);
            client.Timeout = 120000;
        var response = client.Execute(request);
            if (response.StatusCode == HttpStatusCode.OK) return new JsonDeserializer().Deserialize<T>(response);
            SpeedTracer.Trace($"Erro ao efetuar get no mid-e: {response.StatusCode}");
            return default(T);
        }
    }
}
