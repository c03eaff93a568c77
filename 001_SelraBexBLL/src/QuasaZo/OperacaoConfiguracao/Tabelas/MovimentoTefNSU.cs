/*
 * Holds one NSU-level TEF movement as seventeen values, set once by the constructor into private
 * fields named in snake_case, with no validation or conversion.
 */
using System;
using System.Data.SqlClient;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas
{
    internal class MovimentoTefNSU
    {
        int movimento_tef_nsu;
        string identificador;
        int nsu_sitef;
        int codigo_fatura;
        int codlojasitef;
        DateTime data_tm;
        int cupomfiscal;
        string credito_debito;
        decimal valor;
        string nsu_tefdll;
        string cod_autorizacao;
        int nsu_host;
        string ordem_cartao;
        DateTime data_hora;
        string texto_comprovante;
        int id_empresa_servico_tef;
        int id_movimento_cartao_tef;

        /// <summary>
        /// Arguments map by position to the fields in declaration order. empresaServicoTef and
        /// movimentoCartaoTef land in the id_-prefixed fields. The two DateTime values, dataTm and
        /// dataHora, are kept separately, so swapping them at a call site still compiles.
        /// </summary>
        public MovimentoTefNSU(
         int movimentoTefNSU,
        string identificador,
        int nsuSitef,
        int codigoFatura,
        int codLojaSitef,
        DateTime dataTm,
        int cupomFiscal,
        string creditoDebito,
        decimal valor,
        string nsuTefdll,
        string codAutorizacao,
        int nsuHost,
        string ordemCartao,
        DateTime dataHora,
        string textoComprovante,
        int empresaServicoTef,
        int movimentoCartaoTef
            )
        {
            // The this. prefix matters because identificador and valor share their field's name
            // exactly.
            this.movimento_tef_nsu = movimentoTefNSU;
            this.identificador = identificador;
            this.nsu_sitef = nsuSitef;
            this.codigo_fatura = codigoFatura;
            this.codlojasitef = codLojaSitef;
            this.data_tm = dataTm;
            this.cupomfiscal = cupomFiscal;
            this.credito_debito = creditoDebito;
            this.valor = valor;
            this.nsu_tefdll = nsuTefdll;
            this.cod_autorizacao = codAutorizacao;
            this.nsu_host = nsuHost;
            this.ordem_cartao = ordemCartao;
            this.data_hora = dataHora;
            this.texto_comprovante = textoComprovante;
            this.id_empresa_servico_tef = empresaServicoTef;
            this.id_movimento_cartao_tef = movimentoCartaoTef;
        }

    }
}
