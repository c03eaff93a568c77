/*
 * Carries the outcome of a cancellation: Rejeitar accumulates rejection reasons, while Confirmar
 * stores the NSU, the receipt text and, when available, the short and extended logs.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;
using System.Collections.Generic;

namespace BELSAZO.Scarf.Domain.TEF
{
    public class TransacaoEletronicaCancelamento
    {
        public string Nsu { get; set; }
        public string Comprovante { get; set; }
        public TransacaoEletronicaLog Log { get; set; }
        public List<TransacaoEletronicaRejeicao> Rejeicoes { get; set; }

        public TransacaoEletronicaCancelamento()
        {
            Rejeicoes = new List<TransacaoEletronicaRejeicao>();
        }

        public void Rejeitar(string motivo)
        {
            // Each call appends one more reason, and reasons are not deduplicated.
            Rejeicoes.Add(new TransacaoEletronicaRejeicao(motivo));
        }

        public void Confirmar(string nsu, string textoComprovante, MovimentoAuxiliarCartaoTef infoTransacao)
        {
            Nsu = nsu;
            Comprovante = textoComprovante;

            // With a null infoTransacao, Log keeps whatever it held before, which is null on a new
            // instance.
            if (!(infoTransacao is null))
            {
                Log = new TransacaoEletronicaLog { Simplificado = infoTransacao.Log, Extendido = infoTransacao.LogEstendido };
            }
        }
    }
}
