// Stand-in for the Portal Beltaro sign-in service that 004's ServicoPortalBeltaro calls (base address =
// the program's UrlPortalBeltaro setting, http://127.0.0.1:<Porta>/portal/):
//   POST portal/login   {login, senha}                 -> LoginViewModel (user with supervisor flags,
//                                                         temporary token, portals with their companies),
//                                                         or {MensagemErro} for a wrong login or password;
//   POST portal/empresa {tokenTemporario, idEmpresa}   -> SelecionarEmpresaViewModel {TokenJWT, Produtos},
//                                                         "BELSAZO.Fiscal.WebApi" = this server (its fiscal API);
//   POST portal/series  {tokenJWT}                     -> the company's invoice series (401 for an unknown token).
// Users are files PastaDados/portal/usuarios/<login>.json: {"SenhaSha256": hex of SHA-256 of the UTF-8
// password, "Usuario": {Id, NomeCompleto, Email, SupervisorPortal, SupervisorRede}, "Portais": [{Id, Nome,
// IdClassificacao, "Empresas": [{Id, Nome, CNPJ, "Series": [{Serie, Automatica, Modelo, IdModeloNf}]}]}]}.
// The shipped demo user is dados/portal/usuarios/supervisor.json (login "supervisor", password "supervisor").
// Tokens live in memory while the program runs.
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Servidores
{
    public partial class ServidorSubstituto
    {
        private readonly ConcurrentDictionary<string, JObject> _sessoesPortal = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> _empresasPortal = new ConcurrentDictionary<string, JObject>();

        public string PastaUsuariosPortal => Pasta(Path.Combine("portal", "usuarios"));

        /// <summary>
        /// Stores a portal user (dados as in the file comment, without SenhaSha256) with the hash of its password.
        /// </summary>
        public void GuardarUsuarioPortal(string login, string senha, JObject dados)
        {
            var usuario = (JObject)dados.DeepClone();
            usuario["SenhaSha256"] = Sha256(senha);
            File.WriteAllText(Path.Combine(PastaUsuariosPortal, login + ".json"), usuario.ToString());
        }

        [Rota("POST", "portal/login")]
        private Resposta LoginPortal(Requisicao requisicao)
        {
            var corpo = JObject.Parse(requisicao.Corpo);
            string login = (string)corpo["login"] ?? "";
            string arquivo = Path.Combine(PastaUsuariosPortal, login + ".json");
            JObject usuario = login.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && login != "" && File.Exists(arquivo) ? JObject.Parse(File.ReadAllText(arquivo)) : null;

            if (usuario == null || (string)usuario["SenhaSha256"] != Sha256((string)corpo["senha"] ?? ""))
                return Resposta.Json(new { MensagemErro = "Usuário ou senha inválidos." });

            string token = Guid.NewGuid().ToString();
            _sessoesPortal[token] = usuario;
            var dadosUsuario = (JObject)usuario["Usuario"];
            dadosUsuario["Login"] = login;
            return Resposta.Json(new { Usuario = dadosUsuario, TokenTemporario = token, Portais = usuario["Portais"] });
        }

        [Rota("POST", "portal/empresa")]
        private Resposta SelecionarEmpresaPortal(Requisicao requisicao)
        {
            var corpo = JObject.Parse(requisicao.Corpo);
            if (!_sessoesPortal.TryGetValue((string)corpo["tokenTemporario"] ?? "", out JObject usuario))
                return Resposta.Json(new { MensagemErro = "Sessão expirada. Faça o login novamente." });

            var empresa = usuario["Portais"].SelectMany(p => p["Empresas"]).FirstOrDefault(e => (int)e["Id"] == (int)corpo["idEmpresa"]);
            if (empresa == null)
                return Resposta.Json(new { MensagemErro = "Empresa não encontrada para o usuário." });

            string tokenJwt = Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            _empresasPortal[tokenJwt] = (JObject)empresa;
            return Resposta.Json(new
            {
                TokenJWT = tokenJwt,
                Produtos = new[] { new { Produto = "BELSAZO.Fiscal.WebApi", Url = Endereco } }
            });
        }

        [Rota("POST", "portal/series")]
        private Resposta SeriesPortal(Requisicao requisicao)
        {
            var corpo = JObject.Parse(requisicao.Corpo);
            if (!_empresasPortal.TryGetValue((string)corpo["tokenJWT"] ?? "", out JObject empresa))
                return Resposta.Json(new { erro = "Token inválido" }, 401);

            return Resposta.Json(empresa["Series"] ?? new JArray());
        }

        private static string Sha256(string texto)
        {
            using (var sha = SHA256.Create())
                return string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(texto)).Select(b => b.ToString("x2")));
        }
    }
}
