// Stand-in for the fiscal API (BELSAZO.Fiscal.WebApi; FiscalService posts to {urlApiFiscal}api/Sat/AtualizaRequisicaoSat).
// Keeps each body it receives as one line of PastaDados/fiscal/AtualizaRequisicaoSat.jsonl, so a run can
// read what was posted, and answers 200 with true.
using Newtonsoft.Json.Linq;
using System;
using System.IO;

namespace Servidores
{
    public partial class ServidorSubstituto
    {
        private static readonly object _travaFiscal = new object();

        public string ArquivoRequisicoesSat => Path.Combine(Pasta("fiscal"), "AtualizaRequisicaoSat.jsonl");

        [Rota("POST", "api/Sat/AtualizaRequisicaoSat")]
        private Resposta AtualizaRequisicaoSat(Requisicao requisicao)
        {
            JObject corpo;
            try
            {
                corpo = JObject.Parse(requisicao.Corpo);
            }
            catch (Exception)
            {
                return Resposta.Json(new { erro = "Corpo inválido" }, 400);
            }
            if (corpo["idRequisicao"] == null)
                return Resposta.Json(new { erro = "idRequisicao não informado" }, 400);

            lock (_travaFiscal)
                File.AppendAllText(ArquivoRequisicoesSat, corpo.ToString(Newtonsoft.Json.Formatting.None) + Environment.NewLine);

            return Resposta.Json(true);
        }
    }
}
