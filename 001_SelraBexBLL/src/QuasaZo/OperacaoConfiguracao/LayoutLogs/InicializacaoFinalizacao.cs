/*
 * Parses the fixed-width initialization or finalization record of the TEF log, which carries only
 * header fields, equipment numbers and a reserved tail, along with its extended record through
 * LogEstendido. CriaLeiauteLog then builds a MovimentoAuxiliarCartaoTef from the equipment number
 * alone. The record must be at least 255 characters long because the reserved slice runs from 43
 * to 254.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    /// <summary>
    /// Carrega o Layout da Inicialização/Finalização para o Movimento Auxiliar Cartão TEF.
    /// </summary>
    internal class InicializacaoFinalizacao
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
        private string Reservado2;
        private LogEstendido logEstendido;

        public InicializacaoFinalizacao(string stringLog, string stringLogEstendido)
        {
            logEstendido = new LogEstendido(stringLogEstendido);

            NumeroEmpresa = ParseInt32(stringLog.Substring(0, 4)); //4
            NumeroLoja = ParseInt32(stringLog.Substring(4, 6)); //6 / 10
            TipoRegistro = stringLog.Substring(10, 3); //3 / 13
            Data = stringLog.Substring(13, 8); //8 / 21
            Hora = stringLog.Substring(21, 6); //6 / 27
            Reservado1 = stringLog.Substring(27, 2); //2 / 29
            // The equipment number here is six characters at offset 29, wider than the
            // three-character field the transaction layouts use.
            NumeroEquipamento = ParseInt32(stringLog.Substring(29, 6)); //6 / 35
            NumeroFiscalEquipamento = ParseInt32(stringLog.Substring(35, 8)); //8 / 43
            Reservado2 = stringLog.Substring(43, 212); //212 / 255
        }

        public MovimentoAuxiliarCartaoTef CriaLeiauteLog()
        {
            // The number is turned back into text without padding: "000012" was parsed to 12 and
            // is passed as "12", and an unparseable slice is passed as "0".
            return new MovimentoAuxiliarCartaoTef(NumeroEquipamento.ToString());
        }

        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
