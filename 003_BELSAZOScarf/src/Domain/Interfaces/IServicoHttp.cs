/*
 * Abstraction over HTTP calls plus settings for the base address and request headers. Post takes a
 * string uri while Get and Patch take a Uri; calls come in a Task-returning async form or a
 * blocking form, though only Post and Get have both.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace BELSAZO.Scarf.Domain.Interfaces
{
    /// <summary>
    /// Interface de servico de http.
    /// Utilizada como base com definicoes de acoes comuns (get, post, patch)
    /// </summary>
    public interface IServicoHttp
    {
        #region Async
        Task<HttpResponseMessage> PostAsync(string uri, HttpContent content);
        #endregion

        #region Sync
        HttpResponseMessage PostSync(string uri, HttpContent content);
        /// <summary>
        /// Returns a Task even though it sits in the Sync region.
        /// </summary>
        Task<HttpResponseMessage> GetAsync(System.Uri uri);
        HttpResponseMessage GetSync(System.Uri uri);
        HttpResponseMessage PatchSync(System.Uri uri, HttpContent content);
        #endregion

        #region Configuration
        void SetHttpClientBaseAddress(string baseAddress);
        void SetHttpRequestAuthorizationHeader(string contentValue);        
        void SetCustomHttpRequestHeader(string headerName, string headerValue);
        void ClearHttpClientDefaultRequestHeaders();
        #endregion
    }
}
