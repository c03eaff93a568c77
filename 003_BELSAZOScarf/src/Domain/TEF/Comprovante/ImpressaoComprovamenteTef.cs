/*
 * Builds a TEF card receipt as one tagged string: centered company header, two fixed titles, the
 * input receipt lines, then trailing spacer lines, joined by <ENTER/>. The constructor runs the
 * full build, so Comprovante, LinhasComprovante and Nsu are set once it returns. Finalizar reads
 * the NSU, prefixes every line, pads the end and joins, in that order.
 */
using BELSAZO.Scarf.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BELSAZO.Scarf.Domain.TEF.Comprovante
{
    public class ImpressaoComprovamenteTef
    {
        /// <summary>
        /// Width for centering and truncating header text; input receipt lines are not held to it.
        /// </summary>
        private const int TAMANHO_MAXIMO_POR_LINHA = 38;
        private const int LINHAS_ESPACAMENTO_FINAL = 6;

        private string textoComprovante;
        private EmpresaComprovante empresa = null;
        public string Comprovante { get; set; }

        public string Nsu { get; private set; }

        public List<string> LinhasComprovante { get; private set; }

        public ImpressaoComprovamenteTef(string textoComprovante, EmpresaComprovante empresa)
        {
            if (empresa == null)
            {
                throw new ArgumentNullException("empresa", "Empresa do comprovante não foi informada.");
            }
            this.empresa = empresa;
            this.textoComprovante = textoComprovante;
            MontarComprovante();
        }

        public void MontarComprovante()
        {
            LinhasComprovante = new List<string>();
            AdicionarInformacoesEmpresa();
            AdicionarLinhaEmBranco();
            AdicionarConteudoCentralizado("NÃO É DOCUMENTO FISCAL");
            AdicionarConteudoCentralizado("COMPROVANTE CRÉDITO OU DÉBITO");
            AdicionarLinhaEmBranco();
            AdicionarConteudoComprovante(textoComprovante);
            Finalizar();
        }

        public void IdentificarNsu()
        {
            var linhaNSU = LinhasComprovante.Where(l => l.Contains("NSU D-TEF")).FirstOrDefault();
            if (string.IsNullOrEmpty(linhaNSU))
            {
                return;
            }
            // Keeps every digit of the first line containing NSU D-TEF, so 'NSU D-TEF: 001234'
            // gives '001234'; with no match Nsu stays unchanged.
            Nsu = System.Text.RegularExpressions.Regex.Replace(linhaNSU, "[^0-9]", "");
        }

        public void Finalizar()
        {
            // Must precede the prefixing, since the regex keeps digits and each <SPACER_16/> tag
            // would add 16.
            IdentificarNsu();
            IncluirTabulacaoEmCadaLinha();
            IncluirEspacamentoFinalParaCorte();
            AgruparLinhasEmUnicoTexto();
        }

        public void AdicionarInformacoesEmpresa()
        {
            AdicionarConteudoCentralizado(empresa.Nome, true);
            AdicionarConteudoCentralizado(empresa.EnderecoCompleto);
            AdicionarConteudoCentralizado(empresa.DocumentoCompleto);
        }

        public void AdicionarConteudoComprovante(string textoComprovante)
        {
            // Turns literal backslash-r-backslash-n escapes into real breaks so both forms split
            // lines; these lines are neither centered nor wrapped.
            textoComprovante = textoComprovante.Replace("\\r\\n", "\r\n");
            LinhasComprovante.AddRange(textoComprovante.Split(new[] { "\r\n" }, StringSplitOptions.None).ToList());
        }

        public void IncluirTabulacaoEmCadaLinha()
        {
            // Each call adds the prefix again, so repeated calls stack prefixes.
            LinhasComprovante = LinhasComprovante.Select(linha => $"<SPACER_16/><SPACER_16/>{linha}").ToList();
        }

        public void AdicionarLinhaEmBranco()
        {
            LinhasComprovante.Add("<SPACER_16/>");
        }

        public void IncluirEspacamentoFinalParaCorte()
        {
            for (var i = 0; i < LINHAS_ESPACAMENTO_FINAL; i++)
            {
                AdicionarLinhaEmBranco();
            }
        }

        public void AdicionarConteudoCentralizado(string conteudo, bool truncar = false)
        {
            if (string.IsNullOrEmpty(conteudo))
            {
                return;
            }
            if (conteudo.Length > TAMANHO_MAXIMO_POR_LINHA)
            {
                // Over 38 characters: truncation keeps the first 38, otherwise StringHelper.Split
                // pieces are each centered by a recursive call.
                if (truncar)
                {
                    conteudo = conteudo.Substring(0, TAMANHO_MAXIMO_POR_LINHA);
                }
                else
                {
                    var linhasConteudo = StringHelper.Split(conteudo, TAMANHO_MAXIMO_POR_LINHA);
                    foreach (var linhaConteudo in linhasConteudo)
                    {
                        AdicionarConteudoCentralizado(linhaConteudo);
                    }
                    return;
                }
            }

            var espacosDisponiveis = TAMANHO_MAXIMO_POR_LINHA - conteudo.Length;

            var quantidadeEspacoTotal = 0;
            var quantidadeEspacoFinal = 0;

            // Reached only for text of exactly 38 characters, added unpadded.
            if (espacosDisponiveis <= 0)
            {
                LinhasComprovante.Add(conteudo);
                return;
            }
            else if (espacosDisponiveis % 2 != 0 && espacosDisponiveis != 0)
            {
                // Odd gap, e.g. 35 characters: 3 free, target 37 gives 2 leading spaces, and
                // PadRight(36) leaves the 37-character string as is.
                quantidadeEspacoTotal = (((espacosDisponiveis - 1) / 2) + 1) + conteudo.Length;
                quantidadeEspacoFinal = (((espacosDisponiveis - 1) / 2)) + conteudo.Length;
            }
            else
            {
                // Even gap, e.g. 34 characters: 4 free, both targets 36, so 2 leading spaces and
                // no trailing ones.
                quantidadeEspacoTotal = (espacosDisponiveis / 2) + conteudo.Length;
                quantidadeEspacoFinal = quantidadeEspacoTotal;
            }

            conteudo = conteudo.PadLeft(quantidadeEspacoTotal).PadRight(quantidadeEspacoFinal);
            LinhasComprovante.Add(conteudo);
        }

        public void AgruparLinhasEmUnicoTexto()
        {
            this.Comprovante = string.Join("<ENTER/>", LinhasComprovante);
        }
    }
}
