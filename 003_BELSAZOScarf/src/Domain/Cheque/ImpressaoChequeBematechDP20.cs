/*
 * Drives a Bematech DP20 cheque printer through a wrapper created per call on the given port: each
 * print method opens the port, throws an Exception with the return code when opening returns 0,
 * then prints. ValidarInformacoes collects every problem with Banco and PortaImpressora into one
 * newline-separated message, throws it, and returns true only when none is found.
 */
using BELSAZO.Scarf.Domain.Interfaces;
using BELSAZO.Scarf.ViewModels;
using System;

namespace BELSAZO.Scarf.Domain.Cheque
{
    public class ImpressaoChequeBematechDP20 : IImpressaoCheque
    {
        public void ImprimirCheque(ImpressaoChequeViewModel cheque)
        {
            var impressoraCheque = new Fendatra.ERP.ImpressorasCheque.Impressoras.BematechDP20(cheque.PortaImpressora);

            int retorno = impressoraCheque.IniciaPorta();
            if (retorno == 0)
            {
                throw new Exception($"Não foi possível encontrar a impressora na porta: {cheque.PortaImpressora}. Retorno: {retorno}!");
            }
            retorno = impressoraCheque.Fendatra_ImprimeCheque(cheque.Banco, cheque.Valor, cheque.Favorecido, cheque.Cidade, cheque.Data);

            // Only a return of 2 is raised here; any other code after printing lets the method
            // return normally.
            if (retorno == 2)
            {
                throw new Exception($"Não foi possível imprimir o cheque. Retorno: {retorno}!");
            }
        }

        public void ImprimirTextoNaoFormatado(ImpressaoTextoEmChequeViewModel dadosImpressao)
        {
            var impressoraCheque = new Fendatra.ERP.ImpressorasCheque.Impressoras.BematechDP20(dadosImpressao.PortaImpressora);

            int retorno = impressoraCheque.IniciaPorta();
            if (retorno == 0)
            {
                throw new Exception($"Não foi possível encontrar a impressora na porta: {dadosImpressao.PortaImpressora}. Retorno: {retorno}!");
            }
            retorno = impressoraCheque.Fendatra_ImprimeTextoNaoFormatado(dadosImpressao.Conteudo);

            // Unlike cheque printing, any nonzero return after printing text is raised.
            if (retorno != 0)
            {
                throw new Exception($"Não foi possível imprimir o o texto na impressora de cheque. Retorno: {retorno}!");
            }
        }

        public bool ValidarInformacoes(ImpressaoChequeViewModel cheque)
        {
            var mensagemErro = string.Empty;
            if (string.IsNullOrEmpty(cheque.Banco))
            {
                // A newline goes before a message only when earlier messages exist, so the text
                // never starts blank.
                mensagemErro += (string.IsNullOrEmpty(mensagemErro) ? "" : "\n") + "O banco não foi configurado.";
            }
            // A null Banco makes the lifted comparison false, so only the first message appears;
            // an empty Banco has length 0 and gets both messages.
            if (cheque.Banco?.Length < 3)
            {
                mensagemErro += (string.IsNullOrEmpty(mensagemErro) ? "" : "\n") + $"O banco {cheque.Banco} não é válido.";
            }
            if (string.IsNullOrEmpty(cheque.PortaImpressora))
            {
                mensagemErro += (string.IsNullOrEmpty(mensagemErro) ? "" : "\n") + "A porta da impressora não foi informada.";
            }

            if (!string.IsNullOrEmpty(mensagemErro))
            {
                throw new Exception(mensagemErro);
            }
            return true;
        }
    }
}
