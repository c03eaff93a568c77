// Stand-in for the CRM's biometrics API: GET api/Biometria/ObterBiometria/{id}, with an Authorization
// header, answers as a JSON string the fingerprint template (FIR text) stored for that client in
// PastaDados/biometria/<id>.fir; 401 without a token, 404 for a client with no template.
using System.IO;

namespace Servidores
{
    public partial class ServidorSubstituto
    {
        public string PastaBiometria => Pasta("biometria");

        /// <summary>
        /// Stores the template of a client, as the CRM keeps it after an enrolment.
        /// </summary>
        public void GuardarBiometria(int idCliente, string template)
        {
            File.WriteAllText(Path.Combine(PastaBiometria, idCliente + ".fir"), template);
        }

        [Rota("GET", "api/Biometria/ObterBiometria/{id}")]
        private Resposta ObterBiometria(Requisicao requisicao)
        {
            if (string.IsNullOrEmpty(requisicao.Cabecalhos["Authorization"]))
                return Resposta.Json("Token não informado", 401);

            string id = requisicao.Valores["id"];
            string arquivo = Path.Combine(PastaBiometria, id + ".fir");
            if (!int.TryParse(id, out _) || !File.Exists(arquivo))
                return Resposta.Json("Biometria não encontrada para o cliente " + id, 404);

            return Resposta.Json(File.ReadAllText(arquivo));
        }
    }
}
