/*
 * Carries the result of one card payment. It starts with only the request; Rejeitar adds reasons,
 * and Autorizar records the NSU, the slip text, and the authorisation, acquirer and brand codes
 * taken from the movement.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;
using System.Collections.Generic;
using System.Linq;

namespace BELSAZO.Scarf.Domain.TEF
{
    /// <summary>
    /// Result of a card payment: rejected with reasons, or authorised with NSU, slip text and the
    /// acquirer data of the library's auxiliary movement.
    /// </summary>
    public class TransacaoEletronica
    {
        public TransacaoEletronicaSolicitacao Solicitacao { get; private set; }
        public string Nsu { get; private set; }
        public string CodigoAutorizacao { get; private set; }
        public string CNPJAdquirente { get; private set; }
        public string CodigoBandeira { get; private set; }
        public string TextoComprovante { get; private set; }
        public List<TransacaoEletronicaRejeicao> Rejeicoes { get; private set; }

        /// <summary>
        /// True only when there is an NSU and no reason recorded, so a rejection added after
        /// Autorizar still makes the payment unauthorised.
        /// </summary>
        public bool Autorizada { get { return !Rejeicoes.Any() && Nsu != null; } }

        public TransacaoEletronica(TransacaoEletronicaSolicitacao solicitacao)
        {
            Solicitacao = solicitacao;
            // Starts empty so that Autorizada can be read before any other call.
            Rejeicoes = new List<TransacaoEletronicaRejeicao>();
        }

        public void Rejeitar(string motivo)
        {
            Rejeicoes.Add(new TransacaoEletronicaRejeicao(motivo));
        }

        public void Rejeitar(List<string> motivos)
        {
            // Adds one rejection per reason, in list order.
            motivos.ForEach(Rejeitar);
        }

        public void Autorizar(string nsu, string textoComprovante, MovimentoAuxiliarCartaoTef movimento)
        {
            Nsu = nsu;
            TextoComprovante = textoComprovante;
            // The movement is read directly, so it must not be null.
            CodigoAutorizacao = movimento.CodigoAutorizacao;
            CNPJAdquirente = movimento.CNPJRedeAdquirente;
            CodigoBandeira = movimento.CodigoBandeira;
        }
    }
}
