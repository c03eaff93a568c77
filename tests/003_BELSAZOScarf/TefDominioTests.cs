/*
 * Checks the TEF request's domain rules without any device or server. It covers Validar on a
 * request built by the Solicitacao helper, the mapping of transaction and operation types, and the
 * conversion of a split payment into vitrine parameters, including a null split.
 */
using BELSAZO.Scarf.Domain.TEF;
using SelraBex.BLL.Parametros;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    public class TefDominioTests
    {
        /// <summary>
        /// Builds a request that passes validation, with defaults of 100, credit, one installment
        /// and no delay before the first; ValorParcela copies the total, and each theory row
        /// changes arguments so that one rule breaks.
        /// </summary>
        private static TransacaoEletronicaSolicitacao Solicitacao(decimal valor = 100m, TipoTransacao tipo = TipoTransacao.Credito, int parcelas = 1, int prazo = 0)
        {
            return new TransacaoEletronicaSolicitacao { ValorTotal = valor, ValorParcela = valor, QuantidadeParcelas = parcelas, PrazoPrimeiraParcela = prazo, TipoOperacao = TipoOperacao.AVista, TipoTransacao = tipo };
        }

        [Fact]
        public void Solicitacao_completa_e_valida()
        {
            Assert.Empty(Solicitacao().Validar());
        }

        [Theory]
        [InlineData(0, TipoTransacao.Debito, 1, 0, "valor total")]
        [InlineData(10, TipoTransacao.Desconhecido, 1, 0, "tipo da transação")]
        [InlineData(10, TipoTransacao.Credito, 0, 0, "parcelas")]
        [InlineData(10, TipoTransacao.Credito, 3, -1, "prazo")]
        public void Solicitacao_invalida_diz_o_motivo(double valor, TipoTransacao tipo, int parcelas, int prazo, string motivo)
        {
            // valor arrives as double because attribute arguments cannot be decimal, so it is cast
            // here; the first row's 0 becomes 0m and fails on the total.
            var motivos = Solicitacao((decimal)valor, tipo, parcelas, prazo).Validar();

            // Assert.Single demands exactly one reason back, so a broken rule must not trigger
            // others; the expected fragment only has to appear inside that message, e.g. parcelas
            // 0 gives one message containing "parcelas".
            Assert.Contains(motivo, Assert.Single(motivos));
        }

        [Fact]
        public void Tipo_da_transacao_vira_o_tipo_de_pagamento_de_mesmo_nome()
        {
            Assert.Equal(TipoPagamento.Debito, TipoTransacao.Debito.ObterTipoPagamento());
        }

        [Fact]
        public void Tipo_de_operacao_vira_codigo_de_dois_digitos()
        {
            Assert.Equal("06", TipoOperacao.PreDatada.AsCodigo());
        }

        [Fact]
        public void Split_vira_parametros_de_vitrine_e_sem_split_nao_ha_vitrine()
        {
            var split = new TransacaoEletronicaSplitPagamento
            {
                Itens = new List<ParametrosPagamentoVitrineItens> { new ParametrosPagamentoVitrineItens { Codigo = 1, Valor = 60m }, new ParametrosPagamentoVitrineItens { Codigo = 2, Valor = 40m } },
                Recebedores = new List<ParametrosPagamentoVitrineReceber> { new ParametrosPagamentoVitrineReceber { CNPJ = "11222333000181", Valor = 100m } }
            };

            var vitrine = split.ObterParametrosVitrine();

            Assert.True(vitrine.EhSplitPagamento);
            // QuantidadeItensVitrine counts the items, not the receivers: two items and one
            // receiver give 2.
            Assert.Equal(2m, vitrine.QuantidadeItensVitrine);
            // Calling on a null split compiles and does not throw only because
            // ObterParametrosVitrine is an extension method; the test expects null, meaning no
            // vitrine.
            Assert.Null(((TransacaoEletronicaSplitPagamento)null).ObterParametrosVitrine());
        }
    }
}
