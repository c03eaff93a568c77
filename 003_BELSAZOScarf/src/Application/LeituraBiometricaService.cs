/*
 * Drives the NBioBSP COM fingerprint component for enrollment, capture and checks against a
 * customer's stored template. Reads open the auto-detected device, check error codes, enroll or
 * capture, and return the text-encoded template; the device is closed in a finally block.
 * Verification fetches the stored template over HTTP, loads it into a fresh index search and
 * reports success from the component error code. The COM objects live in fields shared by every
 * call on the instance.
 */
using BELSAZO.Scarf.Domain.Interfaces;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;


namespace BELSAZO.Scarf.Application
{
    public class LeituraBiometricaService
    {
        /// <summary>
        /// This value is passed to both Open and Close, so the device that was opened is the one
        /// released.
        /// </summary>
        private const int DEVICE_AUTO_DETECT = 255;
        private NBioBSPCOMLib.NBioBSP componenteBiometria;
        private NBioBSPCOMLib.IDevice objDevice;
        private NBioBSPCOMLib.IExtraction objExtraction;
        private NBioBSPCOMLib.IIndexSearch objIndexSearch;
        public string ChamarFuncionalidadeDeCadastroDoLeitorBiometrico()
        {
            return EfetuarLeituraBiometrica(TipoLeituraBiometrica.Cadastro);
        }

        public string ChamarFuncionalidadeDeCapturaDoLeitorBiometrico()
        {
            return EfetuarLeituraBiometrica(TipoLeituraBiometrica.Captura);
        }

        public async Task<bool> ChamarFuncionalidadeDeVerificacaoDeBiometria(
            int idCliente,
            string biometria,
            string token,
            string urlCrm)
        {
            return await EfetuarVerificacaoBiometrica(idCliente, biometria, token, urlCrm);
        }

        private string EfetuarLeituraBiometrica(TipoLeituraBiometrica tipoLeituraBiometrica)
        {
            string templateBiometrico = string.Empty;

            // This must run before Open, because it creates objDevice and objExtraction; it
            // replaces any objects left from an earlier call.
            InicializarObjetosParaLeituraBiometrica();

            // Open sits outside the try, so Close runs only after Open has returned.
            objDevice.Open(DEVICE_AUTO_DETECT);

            try
            {
                GerarExcecaoQuandoDispositivoNaoEncontrado();
                GerarExcecaoQuandoNaoEfetuarLeituraBiometrica(tipoLeituraBiometrica);

                templateBiometrico = BuscarRetornoDeLeituraBiometrica();
            }
            finally
            {
                objDevice.Close(DEVICE_AUTO_DETECT);
            }

            // An empty TextEncodeFIR becomes an exception, so this method returns only non-empty
            // templates.
            if (string.IsNullOrEmpty(templateBiometrico))
                throw new Exception("Leitura biométrica não realizada");

            return templateBiometrico;
        }

        private async Task<bool> EfetuarVerificacaoBiometrica(
            int idCliente,
            string biometria,
            string token,
            string urlCrm)
        {
            componenteBiometria = new NBioBSPCOMLib.NBioBSP();
            objIndexSearch = (NBioBSPCOMLib.IIndexSearch)componenteBiometria.IndexSearch;

            try
            {
                string biometriaCliente = await ObterBiometriaCliente(idCliente, token, urlCrm);

                // The stored template is the only entry in the new index, registered under
                // idCliente. A zero ErrorCode after the search is the only way to return true. Any
                // exception, including one from the HTTP fetch, yields false.
                objIndexSearch.AddFIR(biometriaCliente, idCliente);
                objIndexSearch.IdentifyUser(biometria, 7);

                return objIndexSearch.ErrorCode == 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private async Task<string> ObterBiometriaCliente(int idCliente, string token, string urlCrm)
        {
            ServicoHttp servicoHttp = new ServicoHttp();

            // The header lives on this new ServicoHttp's client and is cleared right after the
            // request, before the body is read.
            servicoHttp.SetHttpRequestAuthorizationHeader(token);

            Uri uri = new Uri($"{urlCrm}/api/Biometria/ObterBiometria/{idCliente}");

            var response = await servicoHttp.GetAsync(uri);

            servicoHttp.ClearHttpClientDefaultRequestHeaders();

            using (Stream stream = response.Content.ReadAsStreamAsync().Result)
            using (var reader = new StreamReader(stream))
            {
                var responseString = reader.ReadToEndAsync().Result;
                // The body is parsed before the status check, so an error response returns empty
                // only when its body is valid JSON; otherwise the parse throws.
                string retorno = JsonConvert.DeserializeObject(responseString).ToString();

                if (!response.IsSuccessStatusCode)
                    return string.Empty;
                else
                    return retorno;
            }
        }

        private void InicializarObjetosParaLeituraBiometrica()
        {
            componenteBiometria = new NBioBSPCOMLib.NBioBSP();
            objDevice = (NBioBSPCOMLib.IDevice)componenteBiometria.Device;
            objExtraction = (NBioBSPCOMLib.IExtraction)componenteBiometria.Extraction;
        }

        private string BuscarRetornoDeLeituraBiometrica()
        {
            if (!string.IsNullOrEmpty(objExtraction.TextEncodeFIR))
                return objExtraction.TextEncodeFIR;

            return string.Empty;
        }

        private void GerarExcecaoQuandoDispositivoNaoEncontrado()
        {
            // The device error is checked before the component's own error code, so each failure
            // gets its own message.
            if (objDevice.ErrorCode != 0)
                throw new Exception("O dispositivo biométrico não foi encontrado. Verifique se ele está conectado adequadamente.");

            if (componenteBiometria.ErrorCode != 0)
                throw new Exception("Dispositivo biométrico não encontrado");
        }

        private void GerarExcecaoQuandoNaoEfetuarLeituraBiometrica(TipoLeituraBiometrica tipoLeituraBiometrica)
        {
            switch (tipoLeituraBiometrica)
            {
                case TipoLeituraBiometrica.Cadastro:
                    ChamarCadastroBiometrico();
                    break;
                case TipoLeituraBiometrica.Captura:
                    ChamarCapturaBiometrica();
                    break;
            }

            // The component error code read after enroll or capture decides success. A tipo
            // outside the two cases runs neither and only checks the code.
            int codigoErro = componenteBiometria.ErrorCode;

            if (codigoErro != 0)
                throw new Exception($"Ocorreu um problema ao tentar capturar a impressão digital. Código do erro: [{codigoErro}]");
        }

        private void ChamarCadastroBiometrico()
        {
            object var = new object();
            objExtraction.Enroll(var);
        }

        private void ChamarCapturaBiometrica()
        {
            objExtraction.Capture(0);
        }
    }
}
