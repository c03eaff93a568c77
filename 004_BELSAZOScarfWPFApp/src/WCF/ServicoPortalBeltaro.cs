using BELSAZO.Scarf.DataContracts.Serializacao;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Infrastructure.Logging;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Net;
using System.Text;

namespace BELSAZO.Scarf.WPFApp.WCF
{
    /// <summary>
    /// Cliente do serviço de acesso do Portal Beltaro, no endereço da chave UrlPortalBeltaro do
    /// App.config. Erro fica verdadeiro quando a última chamada não obteve resposta do serviço.
    /// </summary>
    public class ServicoPortalBeltaro
    {
        public static ServicoPortalBeltaro Instancia { get; } = new ServicoPortalBeltaro();

        public bool Erro { get; private set; }

        /// <summary>
        /// Usuário, token temporário e portais com suas empresas; ou MensagemErro quando o portal
        /// recusa o login e a senha.
        /// </summary>
        public LoginViewModel FazerLogin(string login, string senha)
        {
            return Enviar<LoginViewModel>("login", new { login, senha });
        }

        /// <summary>
        /// Troca o token temporário do login pelo token da empresa escolhida e os endereços dos
        /// produtos dela.
        /// </summary>
        public SelecionarEmpresaViewModel SelecionarEmpresa(Guid tokenTemporario, int idEmpresa)
        {
            return Enviar<SelecionarEmpresaViewModel>("empresa", new { tokenTemporario, idEmpresa });
        }

        /// <summary>
        /// Séries de nota da empresa do token.
        /// </summary>
        public List<SerieViewModel> ListarSeries(string tokenJWT)
        {
            return Enviar<List<SerieViewModel>>("series", new { tokenJWT });
        }

        private T Enviar<T>(string recurso, object corpo)
        {
            Erro = false;
            try
            {
                using (var cliente = new WebClient { Encoding = Encoding.UTF8 })
                {
                    cliente.Headers[HttpRequestHeader.ContentType] = "application/json";
                    string url = ConfigurationManager.AppSettings["UrlPortalBeltaro"].TrimEnd('/') + "/" + recurso;
                    return SerializacaoJson.Desserializar<T>(cliente.UploadString(url, SerializacaoJson.Serializar(corpo)));
                }
            }
            catch (Exception ex)
            {
                Erro = true;
                SpeedTracer.Trace("Erro ao acessar o portal ({0}): {1}", recurso, ex.Message);
                return default(T);
            }
        }
    }
}
