/*
 * Wraps one HttpClient per instance, with a JSON Accept header, settable default headers and
 * blocking variants of GET, POST and PATCH. Default headers persist across requests until
 * ClearHttpClientDefaultRequestHeaders removes all of them, Accept included. The constructor and
 * PatchSync set ServicePointManager.SecurityProtocol to TLS 1.2, which applies to the whole
 * process.
 */
using BELSAZO.Scarf.Domain.Interfaces;
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace BELSAZO.Scarf.Application
{
    public class ServicoHttp : IServicoHttp
    {
        private readonly HttpClient _httpClient;

        public ServicoHttp()
        {
            _httpClient = new HttpClient();
            _httpClient.DefaultRequestHeaders.Accept.Clear();
            _httpClient.DefaultRequestHeaders.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
        }

        public void SetHttpClientBaseAddress(string baseAddress)
        {
            _httpClient.BaseAddress = new Uri(baseAddress);
        }

        public void SetHttpRequestAuthorizationHeader(string contentValue)
        {
            // With a single argument the whole value becomes the scheme, so the header carries the
            // token text exactly as given, with no prefix added.
            _httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue(contentValue);
        }

        public void SetCustomHttpRequestHeader(string headerName, string headerValue)
        {
            // Authorization is added without validation, so values not in scheme-and-parameter
            // form are accepted. Other names go through Add, which validates them and throws on
            // invalid names.
            if (headerName.Equals("Authorization", StringComparison.CurrentCultureIgnoreCase))
                _httpClient.DefaultRequestHeaders.TryAddWithoutValidation(headerName, headerValue);
            else
                _httpClient.DefaultRequestHeaders.Add(headerName, headerValue);
        }

        public void ClearHttpClientDefaultRequestHeaders()
        {
            _httpClient.DefaultRequestHeaders.Clear();
        }

        public async Task<HttpResponseMessage> GetAsync(Uri uri)
        {
            return await _httpClient.GetAsync(uri);
        }

        public HttpResponseMessage GetSync(Uri uri)
        {
            var httpResult = _httpClient.GetAsync(uri);
            // This blocks the calling thread on Result, and failures arrive wrapped in an
            // AggregateException.
            return httpResult.Result;
        }

        public HttpResponseMessage GetSync(Uri uri, HttpContent content)
        {
            var httpResult = _httpClient.GetAsync(uri);
            return httpResult.Result;
        }

        public async Task<HttpResponseMessage> PostAsync(string uri, HttpContent content)
        {
            return await _httpClient.PostAsync(uri, content);
        }

        public HttpResponseMessage PostSync(string uri, HttpContent content)
        {
            var httpResult = _httpClient.PostAsync(uri, content);
            return httpResult.Result;
        }

        public HttpResponseMessage PatchSync(Uri uri, HttpContent content)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            var requisicao = new System.Net.Http.HttpRequestMessage(new HttpMethod("PATCH"), uri) { Content = content };
            var httpResult = _httpClient.SendAsync(requisicao);

            return httpResult.Result;
        }
    }
}
