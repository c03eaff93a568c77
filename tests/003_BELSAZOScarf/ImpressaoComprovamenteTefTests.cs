/*
 * Tests how ImpressaoComprovamenteTef turns TEF receipt text and an EmpresaComprovante into tagged
 * print text. The output is a centred company header, two fixed titles and the receipt lines, each
 * after a two-spacer margin. Six blank spacer lines follow, and everything is joined with
 * <ENTER/>. The tests also cover the NSU read from the "NSU D-TEF:" line, truncation and wrapping
 * of long header fields, escaped line breaks, and a missing company.
 */
using BELSAZO.Scarf.Domain.TEF.Comprovante;
using System;
using System.Linq;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    public class ImpressaoComprovamenteTefTests
    {
        private const string MARGEM = "<SPACER_16/><SPACER_16/>";
        private const string BRANCO = "<SPACER_16/>";

        private static readonly EmpresaComprovante empresa = new EmpresaComprovante { Nome = "LOJA", EnderecoCompleto = "RUA A, 1", DocumentoCompleto = "CNPJ 1" };

        [Fact]
        public void Comprovante_tem_cabecalho_centralizado_titulos_texto_margem_e_espaco_para_corte()
        {
            var impressao = new ImpressaoComprovamenteTef("VIA CLIENTE\r\nNSU D-TEF: 123456\r\nVALOR 10,00", empresa);

            // Centring on a 38-column line pads by (38 − length) / 2, rounded up. "LOJA" gets
            // (38−4)/2 = 17 spaces, the 22-character first title gets 8, and the 29-character
            // second title gets 4.5, rounded to 5.
            var linhas = new[]
            {
                MARGEM + new string(' ', 17) + "LOJA",
                MARGEM + new string(' ', 15) + "RUA A, 1",
                MARGEM + new string(' ', 16) + "CNPJ 1",
                MARGEM + BRANCO,
                MARGEM + new string(' ', 8) + "NÃO É DOCUMENTO FISCAL",
                MARGEM + new string(' ', 5) + "COMPROVANTE CRÉDITO OU DÉBITO",
                MARGEM + BRANCO,
                MARGEM + "VIA CLIENTE",
                MARGEM + "NSU D-TEF: 123456",
                MARGEM + "VALOR 10,00",
            }.Concat(Enumerable.Repeat(BRANCO, 6));
            Assert.Equal(string.Join("<ENTER/>", linhas), impressao.Comprovante);
            // Nsu is the text after "NSU D-TEF: " on its line, here "123456".
            Assert.Equal("123456", impressao.Nsu);
        }

        [Fact]
        public void Nome_longo_e_cortado_e_endereco_longo_e_quebrado_em_linhas_centralizadas()
        {
            var nome = new string('N', 45);
            var endereco = new string('E', 38) + "RUA DAS FLORES";

            var impressao = new ImpressaoComprovamenteTef("NSU", new EmpresaComprovante { Nome = nome, EnderecoCompleto = endereco });

            // The 45-character name is cut to 38. The 52-character address is broken after 38
            // characters, and the remaining "RUA DAS FLORES" (14) is centred with (38−14)/2 = 12
            // spaces. With DocumentoCompleto null, no document line appears before the blank
            // spacer.
            Assert.Equal(new[] { nome.Substring(0, 38), new string('E', 38), new string(' ', 12) + "RUA DAS FLORES", BRANCO },
                impressao.LinhasComprovante.Take(4).Select(l => l.Substring(MARGEM.Length)));
        }

        [Fact]
        public void Texto_com_quebra_escapada_e_separado_e_sem_linha_NSU_o_Nsu_fica_vazio()
        {
            // In C#, "\\r\\n" is a literal backslash-r-backslash-n sequence, which the class also
            // treats as a line break. The text has no NSU line, so Nsu stays null.
            var impressao = new ImpressaoComprovamenteTef("LINHA 1\\r\\nLINHA 2", empresa);

            Assert.Contains(MARGEM + "LINHA 1", impressao.LinhasComprovante);
            Assert.Contains(MARGEM + "LINHA 2", impressao.LinhasComprovante);
            Assert.Null(impressao.Nsu);
        }

        [Fact]
        public void Sem_empresa_o_comprovante_nao_e_montado()
        {
            // A null empresa throws ArgumentNullException from the constructor, so no comprovante
            // is built.
            Assert.Throws<ArgumentNullException>(() => new ImpressaoComprovamenteTef("texto", null));
        }
    }
}
