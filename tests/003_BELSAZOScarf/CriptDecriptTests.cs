/*
 * Tests that CriptDecript.Decrypt restores the text Encrypt produced for a connection string. It
 * also tests that Decrypt still succeeds when every '+' in the ciphertext has been replaced by a
 * space.
 */
using BELSAZO.Scarf.Application.AzureServiceBus;
using System.Linq;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    public class CriptDecriptTests
    {
        [Fact]
        public void Decrypt_devolve_o_texto_cifrado_por_Encrypt()
        {
            var texto = "Endpoint=sb://127.0.0.1/;SharedAccessKeyName=RootManageSharedAccessKey;SharedAccessKey=a+b/c=";
            var cifrado = CriptDecript.Encrypt(texto);

            Assert.NotEqual(texto, cifrado);
            Assert.Equal(texto, CriptDecript.Decrypt(cifrado));
        }

        [Fact]
        public void Decrypt_aceita_o_mais_trocado_por_espaco()
        {
            // Searches "texto0" to "texto199" for the first input whose ciphertext holds a '+'.
            // First throws if none does, which fails the test.
            var texto = Enumerable.Range(0, 200).Select(i => "texto" + i).First(t => CriptDecript.Encrypt(t).Contains("+"));

            Assert.Equal(texto, CriptDecript.Decrypt(CriptDecript.Encrypt(texto).Replace("+", " ")));
        }
    }
}
