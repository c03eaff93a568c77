/*
 * Tests three rule sets of the BLL with xUnit. The first is which LocalChamada call site the
 * QuasaZoStateMachine accepts for each ChamadaQuasaZo step. The second is the Success flag and
 * Message each Validador subclass sets after Validate. The third is how the Conversor helpers
 * apply defaults, round and keep digits. Every case builds its own objects, so no state passes
 * from one case to the next.
 */
using SelraBex.BLL.Formatadores;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.Validadores;
using Xunit;

namespace SelraBex.Tests
{
    public class RegrasTests
    {
        /// <summary>
        /// The call sites 003 uses are accepted where QuasaZo needs them (Configura initialises, EfetuaPagamento pays).
        /// </summary>
        [Theory]
        [InlineData(LocalChamada.ARQUIVO_INI, ChamadaQuasaZo.Configura, true)]
        [InlineData(LocalChamada.MostrarTelaVenda, ChamadaQuasaZo.Configura, false)]
        [InlineData(LocalChamada.PAGAMENTO, ChamadaQuasaZo.EfetuaPagamento, true)]
        [InlineData(LocalChamada.CancelarVenda, ChamadaQuasaZo.EfetuaPagamento, false)]
        [InlineData(LocalChamada.ImprimirCupomVinculadoTEF, ChamadaQuasaZo.CapturaTextoComprovante, true)]
        [InlineData(LocalChamada.PAGAMENTO, ChamadaQuasaZo.CapturaTextoComprovante, false)]
        [InlineData(LocalChamada.QUEDAENERGIA, ChamadaQuasaZo.FinalizaTransacao, true)]
        public void Maquina_de_estados(LocalChamada local, ChamadaQuasaZo chamada, bool aceita)
        {
            // A fresh machine is built per case, so the result depends only on the (local,
            // chamada) pair and not on any earlier transition.
            Assert.Equal(aceita, new QuasaZoStateMachine().ValidaEstado(local, chamada));
        }

        /// <summary>
        /// Maps a short key to a configured validator. Any other key, such as "data", falls to
        /// ValidadorData with MaxLength 8, so "31/02/25" (8 characters) reaches the date check. The
        /// "validade" key has MaxLength 5, so it rejects the 7-character "12/2030" on length alone.
        /// </summary>
        private static Validador Cria(string nome)
        {
            switch (nome)
            {
                case "numero": return new ValidadorNumero("NÚMERO") { MaxLength = 3 };
                case "exato": return new ValidadorNumero("NÚMERO") { ExactLength = 4 };
                case "valor": return new ValidadorNumero("VALOR") { MinValue = 10, MaxValue = 100 };
                case "opcao": return new ValidadorOpcao("(1,DEBITO)#(2,CREDITO)") { MaxLength = 3 };
                case "validade": return new ValidadorData { MaxLength = 5 };
                default: return new ValidadorData { MaxLength = 8 };
            }
        }

        [Theory]
        [InlineData("numero", "123", "")]
        [InlineData("numero", "1234", "DEVE POSSUIR NO MÁXIMO 3 DÍGITOS!")]
        [InlineData("exato", "123", "DEVE CONTER 4 DÍGITOS!")]
        [InlineData("valor", "5", "VALOR MIN. DE 10")]
        [InlineData("valor", "150", "VALOR MAX. DE 100")]
        [InlineData("opcao", "2", "")]
        [InlineData("opcao", "3", "OPÇÃO INVÁLIDA")]
        [InlineData("opcao", "", "INFORME UMA OPÇÃO")]
        [InlineData("data", "12/30", "")]
        [InlineData("data", "13/30", "DATA INVÁLIDA!")]
        [InlineData("data", "31/02/25", "DATA INVÁLIDA!")]
        [InlineData("validade", "12/2030", "DEVE POSSUIR NO MÁXIMO 5 DÍGITOS!")]
        public void Validadores(string validador, string valor, string mensagem)
        {
            var v = Cria(validador);
            v.Validate(valor);

            // An expected message of "" marks a valid input, so Success and Message are checked
            // together against the same case.
            Assert.Equal(mensagem == "", v.Success);
            Assert.Equal(mensagem, v.Message);
        }

        [Theory]
        [InlineData("42", 42, "1500", 1500)]
        [InlineData("x", 7, null, 3)]
        public void Conversor_com_padrao(string inteiro, int esperadoInteiro, string decimalTexto, int esperadoDecimal)
        {
            // "x" does not parse, so ToIntDef returns the given default 7. A null text makes
            // ToDecimalDef return its default 3m.
            Assert.Equal(esperadoInteiro, Conversor.ToIntDef(inteiro, 7));
            Assert.Equal(esperadoDecimal, Conversor.ToDecimalDef(decimalTexto, 3m));
        }

        [Fact]
        public void Conversor_formata_e_extrai_digitos()
        {
            // The expected 12.35 shows that the midpoint 12.345 is rounded up at two places.
            // Replace makes the check independent of the culture's decimal separator.
            Assert.Equal("12.35", Conversor.DecimalToString(12.345m, 2).Replace(',', '.'));
            // Both the currency sign and the comma are dropped, and a null input gives an empty
            // string rather than an exception.
            Assert.Equal("12345", Conversor.RemoveTodosNaoDigitos("R$ 123,45"));
            Assert.Equal("", Conversor.RemoveTodosNaoDigitos(null));
        }
    }
}
