/*
 * Parses the fixed-width reinitialization record of the TEF log, together with its extended record
 * through LogEstendido. It reads header fields, equipment numbers, a 30-character restart reason
 * and a reserved tail. CriaLeiauteLog builds a MovimentoAuxiliarCartaoTef from the equipment
 * number only. The reserved slice ends at offset 253, so the record needs at least 254 characters
 * or Substring throws.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    /// <summary>
    /// Carrega o Layout da Reinicialização para o Movimento Auxiliar Cartão TEF.
    /// </summary>
    internal class Reinicializacao
    {
        //VARIÃVEIS PRINCIPAIS
        private int NumeroEmpresa; //Número do estabelecimento comercial
        private int NumeroLoja;
        private string TipoRegistro;  //Tipo do registro, indica se administrativo ou registro de transação
        private string Data;          //Data da transação
        private string Hora;          //Hora da transação
        private string Reservado1;
        private int NumeroEquipamento;
        private int NumeroFiscalEquipamento;
        private string MotivoReinicio;
        private string Reservado2;
        private string NsuHost;
        private LogEstendido logEstendido;
        
        public Reinicializacao(string stringLog, string stringLogEstendido)
        {
            logEstendido = new LogEstendido(stringLogEstendido);
            
            NumeroEmpresa = ParseInt32(stringLog.Substring(0, 4)); //4
            NumeroLoja = ParseInt32(stringLog.Substring(4, 6)); //6 / 10
            TipoRegistro = stringLog.Substring(10, 3); //3 / 13
            Data = stringLog.Substring(13, 8); //8 / 21
            Hora = stringLog.Substring(21, 6); //6 / 27
            Reservado1 = stringLog.Substring(27, 2); //2 / 29
            // Six characters at offset 29, as in InicializacaoFinalizacao, not the three-character
            // width of the transaction layouts.
            NumeroEquipamento = ParseInt32(stringLog.Substring(29, 6)); //6 / 35
            NumeroFiscalEquipamento = ParseInt32(stringLog.Substring(35, 8)); //8 / 43
            MotivoReinicio = stringLog.Substring(43, 30); //30 / 73
            Reservado2 = stringLog.Substring(72, 182); //182 / 254
        }

        public MovimentoAuxiliarCartaoTef CriaLeiauteLog()
        {
            // Leading zeros are dropped when the parsed number becomes text again, so "000007" is
            // passed as "7" and a non-numeric slice as "0".
            return new MovimentoAuxiliarCartaoTef(NumeroEquipamento.ToString());
        }
        
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out int result))
                return result;

            return 0;
        }
    }
}
