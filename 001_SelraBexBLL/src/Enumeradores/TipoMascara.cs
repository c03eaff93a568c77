using System.ComponentModel;

namespace SelraBex.BLL.Enumeradores
{
    /// <summary>
    /// Enumerador de tipos de Máscara
    /// </summary>
    public enum TipoMascara
    {
        /// <summary>
        /// Nenhuma
        /// </summary>
        [Description("Nenhuma")]
        Nenhuma = 0,

        /// <summary>
        /// Número Inteiro
        /// </summary>
        [Description("Inteiro")]
        Inteiro = 1,

        /// <summary>
        /// Número Decimal
        /// </summary>
        [Description("Decimal")]
        Decimal = 2,

        /// <summary>
        /// Número Decimal que pode assumir valor negativo
        /// </summary>
        [Description("Decimal_Possivel_Negativo")]
        DecimalPossivelNegativo = 3,

        /// <summary>
        /// Data Curta
        /// </summary>
        [Description("Data")]
        DataCurta = 4,

        /// <summary>
        /// Data Completa - com dia da semana
        /// </summary>
        [Description("Data")]
        DataCompleta = 5,

        /// <summary>
        /// Hora
        /// </summary>
        [Description("Hora")]
        Hora = 6,
    }
}
